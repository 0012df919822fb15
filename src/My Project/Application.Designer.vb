Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.XLStoXLSX1.frm_Main
        End Sub

    End Class

End Namespace
