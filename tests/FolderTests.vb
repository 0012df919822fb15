''' <summary>
''' Choosing an input folder lists its .xls files under a count line, matching the extension in any
''' case but skipping .xlsx and .txt, and each chosen folder path shows in its text box; Close then
''' ends the program.
''' </summary>
Public Class FolderTests

    <Fact>
    Sub Input_Folder_lists_its_xls_files_and_Output_Folder_shows_the_folder()
        Dim folderIn = ProgramRun.NewFolder("a.xls", "B.XLS", "c.xlsx", "d.txt")
        Dim folderOut = ProgramRun.NewFolder()
        Dim program As New ProgramRun

        program.ChooseFolder("Input Folder", folderIn)
        Dim items = CType(program.Main.Controls("lb_files"), ListBox).Items.Cast(Of String).ToArray()
        Assert.Equal("2 Files Found!", items(0))
        Assert.Equal({Path.Combine(folderIn, "B.XLS"), Path.Combine(folderIn, "a.xls")}, items.Skip(1).OrderBy(Function(f) f, StringComparer.Ordinal))
        Assert.Equal(folderIn, program.Main.Controls("tb_folderIn").Text)

        program.ChooseFolder("Output Folder", folderOut)
        Assert.Equal(folderOut, program.Main.Controls("tb_folderOut").Text)

        program.Press(program.Main, "Close")
        program.WaitEnd()
    End Sub

End Class
