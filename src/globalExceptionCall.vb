''' <summary>
''' Shows a DavException in a modal frmException, then disposes it.
''' </summary>
Module globalExceptionCall
    Public Sub ShowError(ByVal Ex As DavException)
        Dim f As New frmException
        f.setException(Ex)
        f.ShowDialog()
        f.Dispose()
    End Sub
End Module
