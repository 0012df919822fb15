Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program through its entry point (My.Application with frm_Main as its main form) and
''' works its windows from the test's thread as a user would. Every run shares one UI thread, since
''' Mono's Windows Forms posts the background worker's events to the first thread that used it.
''' </summary>
Friend Class ProgramRun

    Private Shared ReadOnly starts As New BlockingCollection(Of ManualResetEventSlim)
    Private Shared ReadOnly ui As Thread = StartUiThread()
    Private ReadOnly ended As New ManualResetEventSlim()
    Friend ReadOnly Main As Form

    Sub New()
        ' A run that a failed test left open is closed first.
        For Each form In Application.OpenForms.Cast(Of Form).ToArray()
            form.BeginInvoke(New Action(AddressOf form.Close))
        Next
        Until(Function() Application.OpenForms.Count = 0, "the last run to close")
        starts.Add(ended)
        Main = WaitFor("XLS to XLSX")
    End Sub

    Private Shared Function StartUiThread() As Thread
        Dim thread As New Thread(Sub()
                                     For Each done In starts.GetConsumingEnumerable()
                                         Try
                                             GetType(XLStoXLSX1.frm_Main).Assembly.EntryPoint.Invoke(Nothing, {New String() {}})
                                         Finally
                                             done.Set()
                                         End Try
                                     Next
                                 End Sub) With {.IsBackground = True}
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        Return thread
    End Function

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
        Assert.True(ended.Wait(60000), "the program did not end")
    End Sub

End Class
