' Stand-in for the CAD host's API: commands, their parameter groups and items, and the host's part
' of a parameter (the user's input, ParameterChanged and putting a discarded input back).

Imports System.Collections.ObjectModel
Imports RootPro.RootProCAD.Geometry

Namespace RootPro.RootProCAD.Command

    Public Enum ParameterItemType
        ListParameterType
        ShapeParameterType
        PointParameterType
        IntegerParameterType
    End Enum

    Public Enum CommandState
        ParameterEditing
        DiscardChanges
    End Enum

    Public Class CommandBeginEventArgs
        Inherits EventArgs
    End Class

    Public Class CommandParameterChangedEventArgs
        Inherits EventArgs

        Friend Sub New(ByVal parameterID As Integer)
            Me.ParameterID = parameterID
        End Sub

        Public ReadOnly Property ParameterID As Integer
        Public Property CommandState As CommandState = CommandState.ParameterEditing
    End Class

    Public Class CommandManager
        Private ReadOnly mMacros As New Dictionary(Of String, Action)
        Private ReadOnly mCommands As New Dictionary(Of String, Command)

        ''' <summary>The running command, or Nothing.</summary>
        Public ReadOnly Property ActiveCommand As Command

        Public Sub AddMacroCommand(ByVal name As String, ByVal macro As Action)
            mMacros(name) = macro
        End Sub

        Public Sub RemoveMacroCommand(ByVal macro As Action)
            For Each name As String In mMacros.Keys.ToArray()
                If mMacros(name).Equals(macro) Then mMacros.Remove(name)
            Next
        End Sub

        Public Function AddCommand(ByVal name As String) As Command
            Dim command As New Command
            mCommands.Add(name, command)
            Return command
        End Function

        ''' <summary>Ends the running command, then starts the one registered under the name.</summary>
        Public Sub ExecuteCommand(ByVal name As String)
            EndActiveCommand()
            _ActiveCommand = mCommands(name)
            _ActiveCommand.OnBegin()
        End Sub

        ''' <summary>The host's part: the user runs a macro by its name. False when none has that name.</summary>
        Public Function RunMacro(ByVal name As String) As Boolean
            If Not mMacros.ContainsKey(name) Then Return False
            mMacros(name).Invoke()
            Return True
        End Function

        ''' <summary>The host's part: the user ends the running command.</summary>
        Public Sub EndActiveCommand()
            If _ActiveCommand Is Nothing Then Return
            Dim command As Command = _ActiveCommand
            _ActiveCommand = Nothing
            command.OnEnd()
        End Sub
    End Class

    Public Class Command
        Private mCurrentGroup As Integer

        Public Event Begin As EventHandler(Of CommandBeginEventArgs)
        Public Event [End] As EventHandler
        Public Event ParameterChanged As EventHandler(Of CommandParameterChangedEventArgs)

        Friend Sub New()
        End Sub

        Public Property Name As String
        Public ReadOnly Property ParameterGroups As New CommandParameterGroupCollection

        Public ReadOnly Property CurrentParameterGroupIndex As Integer
            Get
                Return Math.Min(mCurrentGroup, ParameterGroups.Count - 1)
            End Get
        End Property

        ''' <summary>Makes the next group current, from the last back to the first.</summary>
        Public Sub MoveToNextParameter()
            mCurrentGroup = (CurrentParameterGroupIndex + 1) Mod ParameterGroups.Count
        End Sub

        ''' <summary>The item with the ID in the current groups, or Nothing.</summary>
        Public Function GetParameterItemByID(ByVal id As Integer) As ParameterItem
            Dim groupIndex As Integer = FindGroup(id)
            If groupIndex < 0 Then Return Nothing
            Return ParameterGroups(groupIndex).Items.First(Function(item) item.ID = id)
        End Function

        ''' <summary>
        ''' The host's part: the user's input to one item. It sets the item, makes its group
        ''' current and raises ParameterChanged; an answer of DiscardChanges puts the item back.
        ''' False when the input is refused or discarded.
        ''' </summary>
        Public Function Input(ByVal id As Integer, ByVal value As Object) As Boolean
            Dim groupIndex As Integer = FindGroup(id)
            If groupIndex < 0 Then Return False
            Dim group As CommandParameterGroup = ParameterGroups(groupIndex)
            Dim item As ParameterItem = group.Items.First(Function(i) i.ID = id)
            If Not item.Accepts(value) Then Return False
            Dim before As Object = item.Stored
            item.Stored = value
            group.Current = item
            mCurrentGroup = groupIndex
            Dim e As New CommandParameterChangedEventArgs(id)
            RaiseEvent ParameterChanged(Me, e)
            If e.CommandState = CommandState.DiscardChanges Then
                item.Stored = before
                Return False
            End If
            Return True
        End Function

        Private Function FindGroup(ByVal id As Integer) As Integer
            For i As Integer = 0 To ParameterGroups.Count - 1
                If ParameterGroups(i).Items.Any(Function(item) item.ID = id) Then Return i
            Next
            Return -1
        End Function

        Friend Sub OnBegin()
            mCurrentGroup = 0
            RaiseEvent Begin(Me, New CommandBeginEventArgs)
        End Sub

        Friend Sub OnEnd()
            RaiseEvent [End](Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class CommandParameterGroupCollection
        Inherits Collection(Of CommandParameterGroup)

        ''' <summary>Adds a group that holds one new item.</summary>
        Public Overloads Function Add(ByVal type As ParameterItemType, ByVal id As Integer, ByVal name As String) As CommandParameterGroup
            Dim group As New CommandParameterGroup
            group.Items.Add(type, id, name)
            Add(group)
            Return group
        End Function
    End Class

    Public Class CommandParameterGroup
        Friend Current As ParameterItem

        Public ReadOnly Property Items As New ParameterItemCollection

        ''' <summary>The item last given input, else the first.</summary>
        Public ReadOnly Property CurrentItem As ParameterItem
            Get
                Return If(Current, Items(0))
            End Get
        End Property
    End Class

    Public Class ParameterItemCollection
        Inherits Collection(Of ParameterItem)

        Public Overloads Function Add(ByVal type As ParameterItemType, ByVal id As Integer, ByVal name As String) As ParameterItem
            Dim item As ParameterItem
            Select Case type
                Case ParameterItemType.ListParameterType
                    item = New ListParameterItem
                Case ParameterItemType.ShapeParameterType
                    item = New ShapeParameterItem
                Case ParameterItemType.PointParameterType
                    item = New PointParameterItem
                Case Else
                    item = New IntegerParameterItem
            End Select
            item.ID = id
            item.Name = name
            Add(item)
            Return item
        End Function
    End Class

    ''' <summary>An item holds one value; Nothing means empty.</summary>
    Public MustInherit Class ParameterItem
        Friend Stored As Object

        Public Property ID As Integer
        Public Property Name As String
        Public Property Description As String

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Stored Is Nothing
            End Get
        End Property

        Public Sub SetEmpty()
            Stored = Nothing
        End Sub

        ''' <summary>Whether the user's input may set this item to the value.</summary>
        Friend MustOverride Function Accepts(ByVal value As Object) As Boolean
    End Class

    Public Class ListParameterItem
        Inherits ParameterItem

        Public Property Items As String() = {}

        ''' <summary>-1 when empty.</summary>
        Public Property SelectedIndex As Integer
            Get
                Return CInt(If(Stored, -1))
            End Get
            Set(ByVal value As Integer)
                Stored = value
            End Set
        End Property

        Friend Overrides Function Accepts(ByVal value As Object) As Boolean
            Return TypeOf value Is Integer AndAlso CInt(value) >= 0 AndAlso CInt(value) < Items.Length
        End Function
    End Class

    ''' <summary>A picked shape and the point it was picked at.</summary>
    Public Class SelectedShape
        Public Sub New(ByVal shape As Shape, ByVal pickPoint As Point2d)
            Me.Shape = shape
            Me.PickPoint = pickPoint
        End Sub

        Public ReadOnly Property Shape As Shape
        Public ReadOnly Property PickPoint As Point2d
    End Class

    Public Class ShapeParameterItem
        Inherits ParameterItem

        Public Property ShapeTypeFilter As ShapeTypeFilters

        ''' <summary>Nothing when empty.</summary>
        Public ReadOnly Property Shape As SelectedShape
            Get
                Return CType(Stored, SelectedShape)
            End Get
        End Property

        Public ReadOnly Property PickPoint As Point2d
            Get
                Return Shape.PickPoint
            End Get
        End Property

        Friend Overrides Function Accepts(ByVal value As Object) As Boolean
            Return TypeOf value Is SelectedShape AndAlso (CType(value, SelectedShape).Shape.TypeFilter And ShapeTypeFilter) <> 0
        End Function
    End Class

    Public Class PointParameterItem
        Inherits ParameterItem

        Public Property Point As Point2d
            Get
                Return CType(If(Stored, New Point2d), Point2d)
            End Get
            Set(ByVal value As Point2d)
                Stored = value
            End Set
        End Property

        Friend Overrides Function Accepts(ByVal value As Object) As Boolean
            Return TypeOf value Is Point2d
        End Function
    End Class

    Public Class IntegerParameterItem
        Inherits ParameterItem

        Public Property Value As Integer
            Get
                Return CInt(If(Stored, 0))
            End Get
            Set(ByVal value As Integer)
                Stored = value
            End Set
        End Property

        Friend Overrides Function Accepts(ByVal value As Object) As Boolean
            Return TypeOf value Is Integer
        End Function
    End Class

End Namespace
