<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BrilariaTabControl
    Inherits System.Windows.Forms.TabControl

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                For Each ctrl As Control In Me.Controls.Cast(Of Control)().ToArray()
                    ctrl.Dispose()
                Next
                If _BackImage IsNot Nothing Then
                    _BackImage.Dispose()
                End If
                If _BackBufferGraphics IsNot Nothing Then
                    _BackBufferGraphics.Dispose()
                End If
                If _BackBuffer IsNot Nothing Then
                    _BackBuffer.Dispose()
                End If
                If _TabBufferGraphics IsNot Nothing Then
                    _TabBufferGraphics.Dispose()
                End If
                If _TabBuffer IsNot Nothing Then
                    _TabBuffer.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

End Class
