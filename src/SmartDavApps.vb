''' <summary>
''' Steps a fade-in: each call adds 0.04 opacity until 1, then clears notEnd.
''' </summary>
Module SmartDavApps
    Public Sub SmoothAppearDlg(ByRef opacity As Double, ByRef notEnd As Boolean)
        If opacity < 1 Then
            opacity = opacity + 0.04
        Else
            notEnd = False
        End If
    End Sub


End Module
