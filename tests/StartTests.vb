''' <summary>
''' Starts the program, finds each of the five main-window buttons by its text, then presses Close
''' and waits for the run to end.
''' </summary>
Public Class StartTests

    <Fact>
    Sub Start_opens_the_main_window_and_Close_ends_the_program()
        Dim program As New ProgramRun
        For Each button In {"Input Folder", "Output Folder", "Convert", "README", "Close"}
            Assert.IsType(Of Button)(ProgramRun.Find(program.Main, button))
        Next
        program.Press(program.Main, "Close")
        program.WaitEnd()
    End Sub

End Class
