Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program through its entry point (My.Application with frm_Main as its main form) on
''' a thread of its own, and works its windows from the test's thread as a user would.
''' </summary>
Friend Class ProgramRun

    Private ReadOnly ui As New Thread(Sub() GetType(XLStoXLSX1.frm_Main).Assembly.EntryPoint.Invoke(Nothing, {New String() {}}))
    Friend ReadOnly Main As Form

    Sub New()
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Main = WaitFor("XLS to XLSX")
    End Sub

    Shared Function NewFolder(ParamArray files As String()) As String
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        For Each file In files
            IO.File.WriteAllText(Path.Combine(folder, file), "")
        Next
        Return folder
    End Function

    Shared Sub Until(condition As Func(Of Boolean), what As String)
        Dim deadline = Date.Now.AddSeconds(60)
        Do Until condition()
            Assert.True(Date.Now < deadline, "timed out waiting for " & what)
            Thread.Sleep(50)
        Loop
    End Sub

    Function WaitFor(title As String) As Form
        Dim found As Form = Nothing
        Until(Function()
                  found = Application.OpenForms.Cast(Of Form).ToArray().FirstOrDefault(Function(f) f.Text = title AndAlso f.Visible)
                  Return found IsNot Nothing
              End Function, "the window " & title)
        Return found
    End Function

    Shared Function Find(parent As Control, text As String) As Control
        For Each child As Control In parent.Controls
            If child.Text = text Then Return child
            Dim inner = Find(child, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    Sub Press(form As Form, button As String)
        form.BeginInvoke(New Action(AddressOf CType(Find(form, button), Button).PerformClick))
    End Sub

    ''' <summary>Presses a folder button, chooses the folder in its dialog, and waits for the click to end.</summary>
    Sub ChooseFolder(button As String, folder As String)
        Press(Main, button)
        Dim dialog = WaitFor("Browse For Folder")
        Dim owner = CType(dialog.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog), FolderBrowserDialog)
        dialog.Invoke(New Action(Sub() owner.SelectedPath = folder))
        Press(dialog, "OK")
        Until(Function() Not dialog.Visible, "the folder dialog to close")
        Main.Invoke(New Action(Sub() Return))
    End Sub

    ''' <summary>Presses OK on the message box of that title and returns its text.</summary>
    Function Answer(title As String) As String
        Dim box = WaitFor(title)
        Dim text = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
        Press(box, "OK")
        Return text
    End Function

    ''' <summary>Chooses the folders (no output folder when it is Nothing), presses Convert and answers its message.</summary>
    Function Convert(folderIn As String, folderOut As String, title As String) As String
        ChooseFolder("Input Folder", folderIn)
        If folderOut IsNot Nothing Then ChooseFolder("Output Folder", folderOut)
        Press(Main, "Convert")
        Dim message = Answer(title)
        WaitEnd()
        Return message
    End Function

    Sub WaitEnd()
        Assert.True(ui.Join(60000), "the program did not end")
    End Sub

End Class
