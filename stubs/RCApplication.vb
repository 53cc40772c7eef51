' Stand-in for the CAD host's API: the command interface that the host's older add-ins implement,
' the application it hands to them, and the entities they use.

Imports System.Collections.ObjectModel
Imports System.Windows.Forms
Imports RootPro.RCEntities

Namespace RootPro

    ''' <summary>Marks a function that gives the host a command.</summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class RCAddinAttribute
        Inherits Attribute

        Public Sub New(ByVal guid As String, ByVal name As String, ByVal description As String)
        End Sub
    End Class

    Public Interface IRCCommand
        Sub Cancel()
        Sub Execute(ByVal RCApp As IRCApplication)
    End Interface

    Public Interface IRCApplication
        ''' <summary>The pending input, or Nothing when none is pending.</summary>
        ReadOnly Property ActiveInputArgs As RCInputArgs
        ''' <summary>The entities that commands add.</summary>
        ReadOnly Property Drawing As RCGroup
        ''' <summary>Asks the user for a point; Nothing when the user ends the input.</summary>
        Function GetPoint() As Triple
        Function ShowFormDialog(ByVal form As Form) As DialogResult
    End Interface

    ''' <summary>Pending point input: the points the user gives, until it is done.</summary>
    Public Class RCInputArgs
        Private ReadOnly mPoints As Queue(Of Triple)

        Friend Sub New(ByVal points As IEnumerable(Of Triple))
            mPoints = New Queue(Of Triple)(points)
        End Sub

        ''' <summary>Ends the input: no further point is given.</summary>
        Public Sub Done()
            mPoints.Clear()
        End Sub

        Friend Function NextPoint() As Triple
            If mPoints.Count = 0 Then Return Nothing
            Return mPoints.Dequeue()
        End Function

        Friend ReadOnly Property IsDone As Boolean
            Get
                Return mPoints.Count = 0
            End Get
        End Property
    End Class

    ''' <summary>The host's part: the application handed to a command's Execute. Its point input gives the points the user typed, then ends.</summary>
    Public Class RCApplication
        Implements IRCApplication

        Private ReadOnly mInput As RCInputArgs

        Public Sub New(ByVal ParamArray typedPoints() As Triple)
            mInput = New RCInputArgs(typedPoints)
        End Sub

        Public ReadOnly Property ActiveInputArgs As RCInputArgs Implements IRCApplication.ActiveInputArgs
            Get
                Return If(mInput.IsDone, Nothing, mInput)
            End Get
        End Property

        Public ReadOnly Property Drawing As New RCGroup Implements IRCApplication.Drawing

        Public Function GetPoint() As Triple Implements IRCApplication.GetPoint
            Return mInput.NextPoint()
        End Function

        ''' <summary>Shows the form modally until it is closed.</summary>
        Public Function ShowFormDialog(ByVal form As Form) As DialogResult Implements IRCApplication.ShowFormDialog
            Return form.ShowDialog()
        End Function
    End Class

End Namespace

Namespace RootPro.RCEntities

    Public Class Triple
        Public Sub New()
        End Sub

        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        Public Property X As Double
        Public Property Y As Double
    End Class

    ''' <summary>A polyline through its vertices, in order.</summary>
    Public Class RCPolyline
        Inherits Collection(Of Triple)
    End Class

    ''' <summary>A group of entities.</summary>
    Public Class RCGroup
        Inherits Collection(Of Object)
    End Class

    Public Class SafeArrayDouble
    End Class

    Public Class RCSelectArgs
    End Class

End Namespace
