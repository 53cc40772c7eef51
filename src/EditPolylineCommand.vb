' Defines a RootProCAD command that, when executed, keeps the host application, fills a dialog's
' method list with three polyline editing choices, and shows that dialog through the host. Cancel
' ends any pending host input and closes the dialog. Cancel reads mRCApplication, so it relies on
' Execute having set it first.
Imports RootPro
Imports RootPro.RCEntities


Public Class EditPolylineCommand
    Implements IRCCommand

    Dim mRCApplication As IRCApplication = Nothing
    ''' <summary>
    ''' Zero-based index into the Methods list, so the default of 1 preselects "Add joining
    ''' polyline".
    ''' </summary>
    Dim myMethod As Integer = 1
    Dim sibIds As New ArrayList
    Friend WithEvents form As PolylineEditDialog
    Dim CreateGraphics As Integer = -1
    Dim gpCreateGraphicsGuid As Guid
    Dim insertPt As New Triple
    Dim nBulge As New SafeArrayDouble
    Dim plinep As New RCPolyline
    Dim plines As New RCGroup
    Dim sel As RCSelectArgs

#Region "IRCCommand Implementation"

    Public Sub Cancel() Implements RootPro.IRCCommand.Cancel
        'RootProCAD is going to cancel the command.  Clean up any in-process actions.
        If Not mRCApplication.ActiveInputArgs Is Nothing Then
            ' Finishes the pending input request so it does not outlive the cancelled command.
            mRCApplication.ActiveInputArgs.Done()
        End If
        If Not form Is Nothing Then
            form.Close()
            ' Clearing the reference lets a repeated Cancel skip closing the dialog again.
            form = Nothing
        End If
    End Sub

    Public Sub Execute(ByVal RCApp As RootPro.IRCApplication) Implements RootPro.IRCCommand.Execute
        'This is the method that RootProCAD calls to execute the command.
        mRCApplication = RCApp
        Dim Methods() As String = { _
            "Edit existing polyline", _
            "Add joining polyline", _
            "Add fillet arcs"}

        form = New PolylineEditDialog()
        form.cboMethod.Items.AddRange(Methods)
        form.cboMethod.SelectedIndex = myMethod
        mRCApplication.ShowFormDialog(form)
    End Sub
#End Region
End Class
