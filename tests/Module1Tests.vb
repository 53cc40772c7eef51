Imports System.Windows.Forms
Imports RCAddInEditPolylineVB
Imports RootPro
Imports RootPro.RCEntities
Imports Xunit

''' <summary>Runs Module1's commands as the host does, with the stand-in application.</summary>
Public Class Module1Tests

    <Fact>
    Public Sub CreatePolylineAddsOnePolylineThroughThePointsInOrder()
        ' The application is given three points, and the polyline must hold them in the same
        ' order.
        Dim app As New RCApplication(New Triple(0, 0), New Triple(5, 5), New Triple(10, 0))
        Module1.GetCreatePolylineCommand().Execute(app)
        Assert.Equal(1, app.Drawing.Count)
        ' The one drawing entry is read as an RCPolyline and listed as "x,y" per point.
        Assert.Equal({"0,0", "5,5", "10,0"}, CType(app.Drawing(0), RCPolyline).Select(Function(t) t.X & "," & t.Y))
    End Sub

    <Fact>
    Public Sub CreatePolylineWithOnePointAddsNothing()
        ' One point cannot make a polyline, so the drawing stays empty.
        Dim app As New RCApplication(New Triple(1, 1))
        Module1.GetCreatePolylineCommand().Execute(app)
        Assert.Equal(0, app.Drawing.Count)
    End Sub

    <Fact>
    Public Sub EditPolylineShowsTheDialogWithTheSecondMethodSelected()
        Dim command As IRCCommand = Module1.GetEditPolylineCommand()
        Dim items() As String = Nothing
        Dim selected As Integer = -1
        ' The handler is set up before Execute because Execute stays in the modal loop until the
        ' dialog closes.
        WhenShown(Sub(form)
                      Dim combo As ComboBox = form.Controls.OfType(Of ComboBox)().Single()
                      items = combo.Items.Cast(Of String)().ToArray()
                      selected = combo.SelectedIndex
                      ' Cancel closes the dialog so that Execute returns.
                      command.Cancel()
                  End Sub)
        command.Execute(New RCApplication())
        Assert.Equal({"Edit existing polyline", "Add joining polyline", "Add fillet arcs"}, items)
        Assert.Equal(1, selected)
    End Sub

    <Fact>
    Public Sub CancelEndsPendingInputAndClosesTheDialog()
        Dim app As New RCApplication(New Triple(1, 1))
        Dim command As IRCCommand = Module1.GetEditPolylineCommand()
        Dim closing As Boolean = False
        Dim closedByCancel As Boolean = False
        WhenShown(Sub(form)
                      ' The flag is set if Cancel makes the form start closing before it returns.
                      AddHandler form.FormClosing, Sub() closing = True
                      command.Cancel()
                      closedByCancel = closing
                  End Sub)
        command.Execute(app)
        ' Cancel leaves no input pending in the application.
        Assert.Null(app.ActiveInputArgs)
        Assert.True(closedByCancel)
        ' A second Cancel finds nothing left to close.
        command.Cancel()
    End Sub

    ''' <summary>Acts on the dialog once the modal loop shows it.</summary>
    Private Shared Sub WhenShown(ByVal action As Action(Of PolylineEditDialog))
        ' Each tick checks for a visible dialog; the timer is disposed before the action so that
        ' the action runs only once.
        Dim timer As New Timer With {.Interval = 20}
        AddHandler timer.Tick, Sub()
                                   Dim form As PolylineEditDialog = Application.OpenForms.OfType(Of PolylineEditDialog)().FirstOrDefault()
                                   If form Is Nothing OrElse Not form.Visible Then Return
                                   timer.Dispose()
                                   action(form)
                                   ' A dialog that the action left open is closed, so that the test fails instead of hanging.
                                   If form.DialogResult = DialogResult.None Then form.DialogResult = DialogResult.Abort
                               End Sub
        timer.Start()
    End Sub
End Class
