''' <summary>
''' Empty form class that the main form's readme button shows.
''' </summary>
Public Class frm_readMe

End Class
