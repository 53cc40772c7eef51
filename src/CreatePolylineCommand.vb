Imports RootPro
Imports RootPro.RCEntities


Public Class CreatePolylineCommand
    Implements IRCCommand

    Dim mRCApplication As IRCApplication = Nothing

#Region "IRCCommand Implementation"

    Public Sub Cancel() Implements RootPro.IRCCommand.Cancel
        'RootProCAD is going to cancel the command.  Clean up any in-process actions.
        If Not mRCApplication.ActiveInputArgs Is Nothing Then
            ' Ending the pending input stops the point loop in Execute.
            mRCApplication.ActiveInputArgs.Done()
        End If
    End Sub

    Public Sub Execute(ByVal RCApp As RootPro.IRCApplication) Implements RootPro.IRCCommand.Execute
        'This is the method that RootProCAD calls to execute the command.
        mRCApplication = RCApp
        Dim polyline As New RCPolyline

        ' The vertices are asked for one at a time, in order, until the user ends the input.
        Dim vertex As Triple = mRCApplication.GetPoint()
        Do While Not vertex Is Nothing
            polyline.Add(vertex)
            vertex = mRCApplication.GetPoint()
        Loop

        ' A polyline needs two vertices at least, so fewer points add nothing.
        If polyline.Count >= 2 Then
            mRCApplication.Drawing.Add(polyline)
        End If
    End Sub
#End Region
End Class
