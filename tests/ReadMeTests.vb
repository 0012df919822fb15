''' <summary>
''' Pressing README opens a window titled Readme whose rich text box starts with the program's
''' description; the test closes that window, then Close, and waits for the end.
''' </summary>
Public Class ReadMeTests

    <Fact>
    Sub README_opens_the_Readme_window_with_its_text()
        Dim program As New ProgramRun
        program.Press(program.Main, "README")
        Dim readMe = program.WaitFor("Readme")
        Dim text = readMe.Controls("RichTextBox1").Text
        Assert.StartsWith("XLS to XLSX converts every .xls file of a folder to .xlsx.", text)
        Assert.Contains("the program closes when it is done.", text)
        readMe.Invoke(New Action(AddressOf readMe.Close))
        program.Press(program.Main, "Close")
        program.WaitEnd()
    End Sub

End Class
