' Modal error dialog for a DavException with a collapsible detail area. setException stores the
' exception. Each visibility change refreshes the message and stack trace texts and reapplies the
' layout for myState. Button2 toggles between the short Basic layout and the taller Detail layout
' that shows the stack trace.
Partial Public Class frmException

    ''' <summary>
    ''' Starts in Basic and keeps its value while the form lives, so showing the form again keeps
    ''' the last chosen layout.
    ''' </summary>
    Private myState As states = states.Basic
    Public Enum states
        Basic = 0
        Detail = 1
    End Enum

    Dim ex As DavException

    Public Sub setException(ByVal newEx As DavException)
        ex = newEx
    End Sub

    Public Sub New()

        ' Llamada necesaria para el Diseñador de Windows Forms.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        FormatForm(Me, Nothing, False, vbInterface.ToolBar.NONE)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    Private Sub GroupBox1_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupBox1.Enter

    End Sub

    Private Sub FormException_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged

        ' If setException was not called before showing, a generic localized message appears and
        ' the details box stays empty.
        If IsNothing(ex) Then
            ErrorMsg.Text = GetString("Error.NotDefined", True)
        Else
            ' GetBaseException returns the innermost exception, or the exception itself when there
            ' is no inner one; in that case the same message appears twice.
            ErrorMsg.Text = ex.Message & vbNewLine & ex.GetBaseException.Message
            TextBoxDetalles.Text = ex.GetBaseException.StackTrace
        End If

        If myState = states.Basic Then
            stateBasic()
        Else
            stateDetail()
        End If


    End Sub

    Private Sub stateBasic()
        Me.Size = New Size(488, 150)
        TextBoxDetalles.Visible = False
        GroupBox1.Visible = False

        Button2.Text = GetString("Error.DetallesYes", True)
    End Sub

    Private Sub stateDetail()
        Me.Size = New Size(488, 300)
        TextBoxDetalles.Visible = True
        GroupBox1.Visible = True

        Button2.Text = GetString("Error.DetallesNo", True)
    End Sub

    Private Sub frmException_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Icon = UseThisIcon

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        ' The state is flipped together with the layout so a later VisibleChanged reapplies the
        ' same layout.
        If (myState = states.Basic) Then
            myState = states.Detail
            stateDetail()

        Else
            myState = states.Basic
            stateBasic()
        End If

        Invalidate()

    End Sub

End Class

''' <summary>
''' ApplicationException subtype that only passes the message and an optional inner exception to its
''' base.
''' </summary>
Public Class DavException
    Inherits ApplicationException
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)

    End Sub

    Public Sub New(ByVal Message As String, ByVal Inner As Exception)
        MyBase.New(Message, Inner)

    End Sub
End Class
