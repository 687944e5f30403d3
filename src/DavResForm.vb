''' <summary>
''' Form exposing its protected default window procedure to outside callers.
''' </summary>
Public Class DavResForm
    Inherits Form

    ''' <summary>
    ''' ByRef lets the caller see the Result the default procedure sets.
    ''' </summary>
    Public Sub DWP(ByRef m As System.Windows.Forms.Message)
        Me.DefWndProc(m)
    End Sub
End Class
