' Registers one polyline-editing command with the CAD host and then adds or removes a polyline
' vertex as the user fills in the command's parameters. Startup builds the command's parameter
' groups for add mode and also registers a macro that runs the command by name. The
' ParameterChanged handler is attached while the command runs: it calls checkParam to validate
' input and rebuild the groups when a mode changes, then calls editLine inside one undo unit.
' Parameter items are found by fixed IDs, 0 to 7, across both layouts. Delete mode forces point
' snapping on, after saving the user's snap settings into two fields that are read back when the
' mode or command ends.
Imports System
Imports System.Windows.Forms

Imports RootPro.RootProCAD
Imports RootPro.RootProCAD.Command

''' <summary>
''' Entry point class loaded by the host's add-in model; the attribute name matches the value
''' returned by PrimaryCookie.
''' </summary>
<System.AddIn.AddIn("AppAddIn", Version:="1.0", Publisher:="", Description:=""), _
 System.CLSCompliant(False), _
 System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Applications.ProgrammingModel.dll", "9.0.0.0")> _
Public NotInheritable Class AppAddIn
    Inherits RootPro.RootProCAD.ApplicationEntryPoint

    Public Event Startup As System.EventHandler

    Public Event Shutdown As System.EventHandler

    ''' <summary>
    ''' User snap settings captured by userSnapSave and written back by pointingSnapEnd; they only
    ''' hold meaningful values once a save has happened.
    ''' </summary>
    Private UserEnableShapeSnap As Boolean
    Private UserShapeSnapType As ShapeSnapTypes
    ''' <summary>
    ''' Used both to create the command and to execute it from the macro, so the two must stay the
    ''' same string.
    ''' </summary>
    Private PolylineCommandName As String = "EditPolylineVB"

    ''' <summary>
    ''' Values equal the indexes of the two entries in the edit-type list (ID 0), so SelectedIndex
    ''' is compared and cast to this enum directly.
    ''' </summary>
    Private Enum EditType
        EditTypeAdd = 0
        EditTypeDelete
    End Enum

    ''' <summary>
    ''' Values equal the indexes of the three entries in the add-position list (ID 2): start 0,
    ''' middle 1, end 2.
    ''' </summary>
    Private Enum AddType
        AddTypeStart = 0
        AddTypeMiddle
        AddTypeEnd
    End Enum

    ''' <summary>
    ''' Empty hook run during initialization, just before the Startup event is raised.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode(), _
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub OnStartup()
    End Sub

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), _
     System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub FinishInitialization()
        ' Base initialization runs first, so the command manager and settings are ready when the
        ' Startup handler registers the command.
        MyBase.FinishInitialization()
        Me.OnStartup()
        RaiseEvent Startup(Me, System.EventArgs.Empty)
    End Sub

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), _
     System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub OnShutdown()
        ' Shutdown handlers run before the base class shuts down, so the macro is unregistered
        ' while the host is still active.
        RaiseEvent Shutdown(Me, System.EventArgs.Empty)
        MyBase.OnShutdown()
    End Sub

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), _
     System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides ReadOnly Property PrimaryCookie() As String
        Get
            ' Identifier for this add-in; it matches the name given in the AddIn attribute.
            Return "AppAddIn"
        End Get
    End Property

    Private Sub AppAddIn_Startup(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Startup
        ' Registers a macro that only forwards to the command created below through MacroCommand.
        CommandManager.AddMacroCommand("連続線編集", AddressOf MacroCommand)
        Dim command As Command = CommandManager.AddCommand(PolylineCommandName)
        command.Name = "連続線編集"
        ' The command always starts in add mode; delete mode's groups are built later by
        ' checkParam when ID 0 changes.
        AddParameters(command, EditType.EditTypeAdd)
        ' Begin and End attach and detach the ParameterChanged handler and handle snap settings
        ' for delete mode.
        AddHandler command.Begin, AddressOf command_Begin
        AddHandler command.End, AddressOf command_End
    End Sub

    Private Sub AppAddIn_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown
        CommandManager.RemoveMacroCommand(AddressOf MacroCommand)
    End Sub

    ''' <summary>
    ''' Builds group 0, the edit-type list with ID 0, then the mode-specific groups. Group 0 is
    ''' never removed, so later rebuilds only remove groups from index 1 up.
    ''' </summary>
    Private Sub AddParameters(ByVal command As Command, ByVal etype As EditType)
        ' グループを作って、それにパラメータを追加する
        command.ParameterGroups.Add(ParameterItemType.ListParameterType, 0, "編集タイプ")
        Dim listParam As ListParameterItem = CType(command.GetParameterItemByID(0), ListParameterItem)
        listParam.Description = "頂点の追加／削除を指定します。"
        Dim s() As String = {"追加", "削除"}
        listParam.Items = s
        AddParametersSub(command, etype)
        ' The add entry is selected after the groups exist, matching the add-mode layout built at
        ' startup.
        listParam.SelectedIndex = AppAddIn.EditType.EditTypeAdd
    End Sub

    ''' <summary>
    ''' Add mode gets shape ID 1 at group 1 and position list ID 2 at group 2, then groups 3 and 4
    ''' from AddParametersAddSub. Delete mode gets shape ID 5 at group 1 and one group 2 that holds
    ''' point ID 6 and vertex number ID 7.
    ''' </summary>
    Private Sub AddParametersSub(ByVal command As Command, ByVal editType As EditType)
        Select Case editType
            Case AppAddIn.EditType.EditTypeAdd
                Dim shapeGroup As CommandParameterGroup = command.ParameterGroups.Add(ParameterItemType.ShapeParameterType, 1, "図形 ")
                Dim shapeParam As ShapeParameterItem = CType(shapeGroup.CurrentItem, ShapeParameterItem)
                ' Add mode accepts both lines and polylines; a line is turned into a three-point
                ' polyline by editLine.
                shapeParam.ShapeTypeFilter = ShapeTypeFilters.Polyline Or ShapeTypeFilters.Line
                shapeParam.Description = "線または連続線を指定します。"

                command.ParameterGroups.Add(ParameterItemType.ListParameterType, 2, "追加位置")
                Dim listParam As ListParameterItem = CType(command.GetParameterItemByID(2), ListParameterItem)
                listParam.Description = "追加する位置を指定します。"
                Dim s() As String = {"始点", "中間", "終点"}
                listParam.Items = s
                ' Add position defaults to middle, so the add layout starts with five groups (0 to
                ' 4); checkParam uses a count of 5 to detect this layout.
                AddParametersAddSub(command, AppAddIn.AddType.AddTypeMiddle)
                listParam.SelectedIndex = AppAddIn.AddType.AddTypeMiddle
            Case AppAddIn.EditType.EditTypeDelete
                Dim shapeGroup As CommandParameterGroup = command.ParameterGroups.Add(ParameterItemType.ShapeParameterType, 5, "図形 ")
                Dim shapeParam As ShapeParameterItem = CType(shapeGroup.CurrentItem, ShapeParameterItem)
                ' Delete mode accepts only polylines, since a line has no vertex that can be
                ' removed.
                shapeParam.ShapeTypeFilter = ShapeTypeFilters.Polyline
                shapeParam.Description = "連続線を指定します。"

                Dim pointGroup As CommandParameterGroup = command.ParameterGroups.Add(ParameterItemType.PointParameterType, 6, "削除点")
                Dim pointParam As PointParameterItem = CType(command.GetParameterItemByID(6), PointParameterItem)
                pointParam.Description = "削除する頂点を指定します。"
                ' The vertex number is a second item inside the point group, so either a picked
                ' point or a number can identify the vertex.
                Dim vertexNumberParam As IntegerParameterItem = CType(pointGroup.Items.Add(ParameterItemType.IntegerParameterType, 7, "頂点番号"), IntegerParameterItem)
                vertexNumberParam.Description = "削除する頂点の番号を指定します。"
        End Select
    End Sub

    ''' <summary>
    ''' Middle adds vertex number group ID 3 before point group ID 4; start and end add only the
    ''' point group. The result is five groups for middle and four for start or end.
    ''' </summary>
    Private Sub AddParametersAddSub(ByVal command As Command, ByVal addType As AddType)
        Select Case addType
            Case AppAddIn.AddType.AddTypeMiddle
                command.ParameterGroups.Add(ParameterItemType.IntegerParameterType, 3, "頂点番号")
                Dim vertexNumberParam As IntegerParameterItem = CType(command.GetParameterItemByID(3), IntegerParameterItem)
                vertexNumberParam.Description = "追加する頂点の番号を指定します。"
            Case AppAddIn.AddType.AddTypeStart
            Case AppAddIn.AddType.AddTypeEnd
        End Select
        command.ParameterGroups.Add(ParameterItemType.PointParameterType, 4, "追加点")
        Dim pointParam As PointParameterItem = CType(command.GetParameterItemByID(4), PointParameterItem)
        pointParam.Description = "追加する頂点を指定します。"
    End Sub

    ''' <summary>
    ''' Begins listening for parameter changes; if the command opens in delete mode, the user's snap
    ''' settings are saved before point-on-shape snapping is forced on.
    ''' </summary>
    Private Sub command_Begin(ByVal sender As Object, ByVal e As RootPro.RootProCAD.Command.CommandBeginEventArgs)
        Dim command As Command = CType(sender, Command)
        AddHandler command.ParameterChanged, AddressOf command_ParameterChanged
        Dim listParam As ListParameterItem = CType(command.GetParameterItemByID(0), ListParameterItem)
        If listParam.SelectedIndex = AppAddIn.EditType.EditTypeDelete Then
            userSnapSave()
            pointingSnapStart()
        End If
    End Sub

    ''' <summary>
    ''' Detaches the handler attached in command_Begin and restores the saved snap settings if the
    ''' command ends in delete mode.
    ''' </summary>
    Private Sub command_End(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim command As Command = CType(sender, Command)
        RemoveHandler command.ParameterChanged, AddressOf command_ParameterChanged
        Dim listParam As ListParameterItem = CType(command.GetParameterItemByID(0), ListParameterItem)
        If listParam.SelectedIndex = AppAddIn.EditType.EditTypeDelete Then
            pointingSnapEnd()
        End If
    End Sub

    ''' <summary>
    ''' Runs on every parameter change: checkParam decides whether the inputs are complete and
    ''' valid, and only then does editLine change the drawing.
    ''' </summary>
    Private Sub command_ParameterChanged(ByVal sender As Object, ByVal e As RootPro.RootProCAD.Command.CommandParameterChangedEventArgs)
        Dim doc As Document = ActiveDocument
        Dim command As Command = CType(sender, Command)

        ' パラメータのチェックと作図
        Dim isChecked As Boolean = False
        ' A failure during checking shows a message and leaves isChecked False, so no edit is
        ' attempted.
        Try
            isChecked = checkParam(command, e)
        Catch exception As Exception
            MessageBox.Show("パラメータチェックエラー" & ControlChars.Lf & exception.Message)
        End Try

        If isChecked = True Then
            ' Wraps the edit in one undo unit, so one undo reverts the vertex change and, for a
            ' line, both the delete and the new polyline.
            doc.UndoManager.BeginUndoUnit()
            Dim sw As New System.Diagnostics.Stopwatch
            sw.Start()
            Try
                ' Drawing errors are shown as a message; the undo unit is still closed below
                ' because the exception is caught here.
                editLine(command)
            Catch exception As Exception
                MessageBox.Show("作図エラー" & ControlChars.Lf & exception.Message)
            End Try
            ' Reports the ParameterEditing state back through the event args after the edit.
            e.CommandState = CommandState.ParameterEditing
            AddHandler command.ParameterChanged, AddressOf command_ParameterChanged
            RemoveHandler command.ParameterChanged, AddressOf command_ParameterChanged
            sw.Stop()
            doc.UndoManager.EndUndoUnit()
        End If
    End Sub

    ''' <summary>
    ''' Target of the macro registered at startup; runs the command through its stored name.
    ''' </summary>
    Private Sub MacroCommand()
        CommandManager.ExecuteCommand(PolylineCommandName)
    End Sub

    ''' <summary>パラメータのチェックとパラメータの状態切り替え</summary>
    Private Function checkParam(ByVal command As Command, ByVal e As RootPro.RootProCAD.Command.CommandParameterChangedEventArgs) As Boolean
        ' Returns True only when the inputs are complete and the change should be applied. It
        ' returns False, sometimes with DiscardChanges, when input is missing or invalid, or when
        ' the change only rebuilt the parameter layout. Items for both modes are fetched by ID,
        ' although only one mode's groups are built at a time.
        Dim currentPrameterId As Integer = e.ParameterID
        Dim listParam0 As ListParameterItem = CType(command.GetParameterItemByID(0), ListParameterItem)
        Dim shapeParam1 As ShapeParameterItem = CType(command.GetParameterItemByID(1), ShapeParameterItem)
        Dim listParam2 As ListParameterItem = CType(command.GetParameterItemByID(2), ListParameterItem)
        Dim intParam3 As IntegerParameterItem = CType(command.GetParameterItemByID(3), IntegerParameterItem)
        Dim pointParam4 As PointParameterItem = CType(command.GetParameterItemByID(4), PointParameterItem)
        Dim shapeParam5 As ShapeParameterItem = CType(command.GetParameterItemByID(5), ShapeParameterItem)
        Dim pointParam6 As PointParameterItem = CType(command.GetParameterItemByID(6), PointParameterItem)
        Dim intParam7 As IntegerParameterItem = CType(command.GetParameterItemByID(7), IntegerParameterItem)

        ' A parameter that was just cleared stops processing here; IDs 0 and 2 are lists and skip
        ' this test.
        Select Case currentPrameterId
            Case 1
                If shapeParam1.IsEmpty = False Then
                Else
                    Return False
                End If
            Case 3
                If intParam3.IsEmpty = False Then
                Else
                    Return False
                End If
            Case 4
                If pointParam4.IsEmpty = False Then
                Else
                    Return False
                End If
            Case 5
                If shapeParam5.IsEmpty = False Then
                Else
                    Return False
                End If
            Case 6
                If pointParam6.IsEmpty = False Then
                Else
                    Return False
                End If
            Case 7
                If intParam7.IsEmpty = False Then
                Else
                    Return False
                End If
        End Select

        If listParam0.IsEmpty = True Then
            Return False
        End If
        ' The list index is cast straight to EditType, since the enum values match the list order.
        Dim editType As EditType = CType(listParam0.SelectedIndex, EditType)
        Select Case currentPrameterId
            Case 0  '編集タイプを変更
                ' Switching to add restores the user's snap settings, clears the delete inputs and
                ' removes delete groups 2 and 1. Removal runs from the highest index down, so
                ' lower indexes stay valid.
                If listParam0.SelectedIndex = AppAddIn.EditType.EditTypeAdd Then
                    pointingSnapEnd()
                    '削除
                    shapeParam5.SetEmpty()
                    pointParam6.SetEmpty()
                    intParam7.SetEmpty()

                    command.ParameterGroups.RemoveAt(2)
                    command.ParameterGroups.RemoveAt(1)

                    AddParametersSub(command, AppAddIn.EditType.EditTypeAdd)
                Else
                    ' Snap settings are saved before snapping is forced on; reversing the two
                    ' calls would save the forced values as the user's.
                    userSnapSave()
                    pointingSnapStart()
                    '削除
                    shapeParam1.SetEmpty()
                    pointParam4.SetEmpty()

                    ' Five groups means the middle layout with vertex number group 4; start or end
                    ' layouts have four groups and no group 4 to remove.
                    If command.ParameterGroups.Count = 5 Then
                        intParam3.SetEmpty()
                        command.ParameterGroups.RemoveAt(4)
                    End If
                    command.ParameterGroups.RemoveAt(3)

                    command.ParameterGroups.RemoveAt(2)
                    command.ParameterGroups.RemoveAt(1)

                    AddParametersSub(command, AppAddIn.EditType.EditTypeDelete)
                End If
                ' A mode switch only rebuilds the groups, so nothing is drawn.
                Return False
            Case Else
                Select Case editType
                    Case AppAddIn.EditType.EditTypeAdd
                        ' The target shape is Nothing until ID 1 is filled; later code only
                        ' dereferences it after checking that ID 1 is set.
                        Dim splitShape As Shape = If(shapeParam1.IsEmpty, Nothing, shapeParam1.Shape.Shape)

                        ' When a shape is picked in middle mode and no vertex number is given yet,
                        ' the number is derived from the pick position.
                        If currentPrameterId = 1 AndAlso listParam2.SelectedIndex = AppAddIn.AddType.AddTypeMiddle AndAlso intParam3.IsEmpty = True Then
                            Dim shapeIndex As Integer

                            If TypeOf splitShape Is LineShape Then
                                ' A line has two points, so the new vertex goes at index 1,
                                ' between start and end.
                                shapeIndex = 1
                            Else
                                Dim polyline As PolylineShape = CType(splitShape, PolylineShape)
                                Dim p As Geometry.Point2d = shapeParam1.PickPoint
                                ' The pick point is snapped to the closest point on the polyline,
                                ' and the code then looks for the first segment that contains that
                                ' point.
                                Dim pos As Geometry.PointOnShape = polyline.GetClosestPoint(p)

                                Dim pointCount As Integer = polyline.PointCount
                                shapeIndex = 0
                                ' Segment i runs from Points(i) to Points(i + 1); a hit gives
                                ' insertion index i + 1. Example: a pick on the segment from
                                ' Points(1) to Points(2) gives 2. If no segment matches, the index
                                ' stays 0.
                                For i As Integer = 0 To pointCount - 2
                                    Dim st As Geometry.Point2d = polyline.Points(i)
                                    Dim en As Geometry.Point2d = polyline.Points(i + 1)
                                    Dim line As LineShape = ShapeFactory.CreateLine(st, en)
                                    If line.IsPointOnShape(pos.Point) = True Then
                                        ' 見つかった
                                        shapeIndex = i + 1
                                        Exit For
                                    End If
                                Next
                            End If

                            ' Setting the value fills ID 3, so the later readiness check passes
                            ' without the user typing a number.
                            intParam3.Value = shapeIndex
                        End If

                        ' Changing the add position rebuilds groups 3 and 4 to match it.
                        If currentPrameterId = 2 Then
                            Select Case listParam2.SelectedIndex
                                Case AppAddIn.AddType.AddTypeStart, AppAddIn.AddType.AddTypeEnd ' 始点／終点を選択した場合
                                    ' Leaving middle removes both the vertex number and point
                                    ' groups, then re-adds only the point group.
                                    If command.ParameterGroups.Count = 5 Then
                                        ' 既存の3番と4番のパラメータグループを削除
                                        command.ParameterGroups.RemoveAt(4)
                                        command.ParameterGroups.RemoveAt(3)
                                        ' パラメータグループを追加
                                        AddParametersAddSub(command, CType(listParam2.SelectedIndex, AddType))

                                        ' ポイントオンを選択していない場合
                                        If shapeParam1.IsEmpty = True Then
                                            command.MoveToNextParameter()
                                        End If
                                        ' The layout changed, so nothing is drawn on this event.
                                        Return False
                                    Else
                                        ' ポイントオンを選択していない場合
                                        If shapeParam1.IsEmpty = True Then
                                            command.MoveToNextParameter()
                                        End If
                                    End If
                                ' Entering middle rebuilds groups 3 and 4 and clears the shape, so
                                ' the vertex number is derived again from the next pick.
                                Case AppAddIn.AddType.AddTypeMiddle  ' "中間"を選択した場合
                                    If command.ParameterGroups.Count = 5 Then
                                        command.ParameterGroups.RemoveAt(4)
                                    End If
                                    command.ParameterGroups.RemoveAt(3)
                                    AddParametersAddSub(command, AppAddIn.AddType.AddTypeMiddle)
                                    shapeParam1.SetEmpty()
                                    ' When the current group is the position list (group 2), the
                                    ' focus advances twice past it.
                                    If command.CurrentParameterGroupIndex = 2 Then
                                        command.MoveToNextParameter()
                                        command.MoveToNextParameter()
                                    End If
                                    Return False
                            End Select
                        End If

                        ' A vertex number below 1 is rejected, because index 0 would insert before
                        ' the first vertex, which is what start mode does.
                        If currentPrameterId = 3 AndAlso intParam3.Value < 1 Then
                            e.CommandState = CommandState.DiscardChanges
                            Return False
                        End If

                        ' Editing needs the shape and the point; middle mode also needs a vertex
                        ' number.
                        If shapeParam1.IsEmpty = False AndAlso pointParam4.IsEmpty = False AndAlso (listParam2.SelectedIndex <> AppAddIn.AddType.AddTypeMiddle OrElse intParam3.IsEmpty = False) Then

                            ' The duplicate tests below only apply when the new point lies on the
                            ' shape; a point off the shape goes straight to the edit.
                            If splitShape.IsPointOnShape(pointParam4.Point) = True Then
                                If TypeOf splitShape Is LineShape Then
                                    Dim line As LineShape = CType(splitShape, LineShape)
                                    ' On a line, a point equal to either end is rejected and
                                    ' cleared, so the user must pick again.
                                    If line.StartPoint.Equals(pointParam4.Point) = True OrElse line.EndPoint.Equals(pointParam4.Point) = True Then
                                        pointParam4.SetEmpty()
                                        Return False
                                    End If
                                Else
                                    Dim polyline As PolylineShape = CType(splitShape, PolylineShape)
                                    Select Case listParam2.SelectedIndex
                                        Case AppAddIn.AddType.AddTypeMiddle  '間
                                            ' In middle mode the neighbours of insertion index n
                                            ' are Points(n - 1) and Points(n). Example: for n = 2
                                            ' the point is compared with Points(1) and Points(2).
                                            ' n is clamped as editLine clamps it.
                                            Dim n As Integer = Math.Min(intParam3.Value, polyline.PointCount - 1)
                                            If polyline.Points(n).Equals(pointParam4.Point) = True OrElse polyline.Points(n - 1).Equals(pointParam4.Point) = True Then
                                                pointParam4.SetEmpty()
                                                Return False
                                            End If
                                        Case AppAddIn.AddType.AddTypeStart  '始点
                                            ' Start mode rejects a point equal to the first or
                                            ' second vertex.
                                            If polyline.Points(0).Equals(pointParam4.Point) = True OrElse polyline.Points(1).Equals(pointParam4.Point) = True Then
                                                pointParam4.SetEmpty()
                                                Return False
                                            End If
                                        Case AppAddIn.AddType.AddTypeEnd  '終点
                                            ' End mode rejects a point equal to the last or
                                            ' second-to-last vertex.
                                            If polyline.Points(polyline.PointCount - 1).Equals(pointParam4.Point) = True OrElse polyline.Points(polyline.PointCount - 2).Equals(pointParam4.Point) = True Then
                                                pointParam4.SetEmpty()
                                                Return False
                                            End If
                                    End Select
                                End If
                            End If
                        Else
                            Return False
                        End If
                    Case AppAddIn.EditType.EditTypeDelete
                        ' Negative vertex numbers are discarded; numbers past the end are clamped
                        ' later in editLine.
                        If currentPrameterId = 7 AndAlso intParam7.Value < 0 Then
                            e.CommandState = CommandState.DiscardChanges
                            Return False
                        End If
                        ' A picked delete point must be a vertex, either of the chosen polyline or
                        ' of some polyline in the drawing.
                        If currentPrameterId = 6 Then
                            If shapeParam5.IsEmpty = True Then
                                ' 削除する点が与えられた場合は、その頂点を含む図形を検索する
                                ' 削除する頂点がない場合は戻り
                                Dim doc As Document = ActiveDocument
                                Dim drawing As Drawing = doc.CurrentDrawing
                                ' With no shapes in the drawing, no vertex can match the picked
                                ' point.
                                If drawing.Shapes.Count = 0 Then
                                    e.CommandState = CommandState.DiscardChanges
                                    Return False
                                End If
                                Dim shape As Shape = Nothing
                                Dim isFind As Boolean = False
                                ' Walks every polyline in the current drawing; a point on a shape
                                ' only counts when it equals one of that shape's vertices. The
                                ' found shape is not stored in ID 5, so the final check still
                                ' waits for a shape.
                                shape = drawing.Shapes.GetNextShape(shape, ShapeTypeFilters.Polyline)
                                Do While Not shape Is Nothing
                                    If CType(shape, PolylineShape).IsPointOnShape(pointParam6.Point) = True Then
                                        For i As Integer = 0 To CType(shape, PolylineShape).PointCount - 1
                                            If CType(shape, PolylineShape).Points(i).Equals(pointParam6.Point) Then
                                                isFind = True
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    shape = drawing.Shapes.GetNextShape(shape, ShapeTypeFilters.Polyline)
                                Loop
                                If isFind = False Then
                                    e.CommandState = CommandState.DiscardChanges
                                    Return False
                                End If
                            Else
                                ' 削除する点が選択された図形の頂点ではなく、すでに選択されている図形に対して
                                ' その図形の中に含まれているかどうか
                                Dim polyline As PolylineShape = CType(shapeParam5.Shape.Shape, PolylineShape)
                                ' With a shape chosen, the point must equal one of its vertices
                                ' exactly.
                                Dim isFind As Boolean = False
                                For i As Integer = 0 To polyline.PointCount - 1
                                    If polyline.Points(i).Equals(pointParam6.Point) = True Then
                                        isFind = True
                                        Exit For
                                    End If
                                Next
                                If isFind = False Then
                                    e.CommandState = CommandState.DiscardChanges
                                    Return False
                                End If
                            End If
                        End If

                        ' A newly picked polyline must keep at least two distinct vertices after
                        ' one is removed.
                        If currentPrameterId = 5 Then
                            ' 削除後に図形が３点未満になる場合は例外
                            Dim polyline As PolylineShape = CType(shapeParam5.Shape.Shape, PolylineShape)
                            ' Collects distinct vertices and stops at three. Example: vertices A,
                            ' B, A give a count of 2, so the pick is discarded.
                            Dim pointList(polyline.PointCount) As Geometry.Point2d
                            Dim pointListCount As Integer = 0

                            For i As Integer = 0 To polyline.PointCount - 1
                                Dim j As Integer
                                For j = 0 To pointListCount - 1
                                    If pointList(j).Equals(polyline.Points(i)) Then
                                        Exit For
                                    End If
                                Next
                                If j = pointListCount Then
                                    pointList(pointListCount) = polyline.Points(i)
                                    pointListCount = pointListCount + 1
                                End If
                                If pointListCount = 3 Then
                                    Exit For
                                End If
                            Next

                            If pointListCount < 3 Then
                                e.CommandState = CommandState.DiscardChanges
                                Return False
                            End If

                            ' A point picked before the shape must also be a vertex of the new
                            ' shape.
                            If pointParam6.IsEmpty = False Then
                                Dim isFind As Boolean = False
                                For i As Integer = 0 To polyline.PointCount - 1
                                    If polyline.Points(i).Equals(pointParam6.Point) = True Then
                                        isFind = True
                                        Exit For
                                    End If
                                Next
                                If isFind = False Then
                                    e.CommandState = CommandState.DiscardChanges
                                    Return False
                                End If
                            End If
                        End If


                        ' Deleting needs the shape plus either a point or a vertex number.
                        If shapeParam5.IsEmpty = False Then
                            If pointParam6.IsEmpty = False OrElse intParam7.IsEmpty = False Then
                            Else
                                Return False
                            End If
                        Else
                            Return False
                        End If
                End Select
        End Select
        ' Reached when every required input is present and passed the checks for its mode.
        Return True
    End Function

    ''' <summary>
    ''' Applies the edit with the validated parameters. In add mode it inserts ID 4's point into the
    ''' shape from ID 1; in delete mode it removes one vertex from ID 5's polyline. It assumes
    ''' checkParam returned True for the current inputs.
    ''' </summary>
    Private Sub editLine(ByVal command As Command)
        Dim doc As Document = ActiveDocument

        Dim listParam0 As ListParameterItem = CType(command.GetParameterItemByID(0), ListParameterItem)
        Dim shapeParam1 As ShapeParameterItem = CType(command.GetParameterItemByID(1), ShapeParameterItem)
        Dim listParam2 As ListParameterItem = CType(command.GetParameterItemByID(2), ListParameterItem)
        Dim intParam3 As IntegerParameterItem = CType(command.GetParameterItemByID(3), IntegerParameterItem)
        Dim pointParam4 As PointParameterItem = CType(command.GetParameterItemByID(4), PointParameterItem)
        Dim shapeParam5 As ShapeParameterItem = CType(command.GetParameterItemByID(5), ShapeParameterItem)
        Dim pointParam6 As PointParameterItem = CType(command.GetParameterItemByID(6), PointParameterItem)
        Dim intParam7 As IntegerParameterItem = CType(command.GetParameterItemByID(7), IntegerParameterItem)

        Select Case listParam0.SelectedIndex
            Case AppAddIn.EditType.EditTypeAdd
                Dim splitShape As Shape = shapeParam1.Shape.Shape
                If TypeOf splitShape Is LineShape Then
                    ' 線だった場合
                    Dim drawing As Drawing = doc.CurrentDrawing
                    ' Three points: the two line ends plus the new point, ordered by the add
                    ' position.
                    Dim points(2) As Geometry.Point2d
                    Select Case listParam2.SelectedIndex
                        Case AppAddIn.AddType.AddTypeStart  ' 始点の場合
                            points(0) = pointParam4.Point
                            points(1) = CType(splitShape, LineShape).StartPoint
                            points(2) = CType(splitShape, LineShape).EndPoint
                        Case AppAddIn.AddType.AddTypeMiddle ' 中間点の場合
                            points(0) = CType(splitShape, LineShape).StartPoint
                            points(1) = pointParam4.Point
                            points(2) = CType(splitShape, LineShape).EndPoint
                        Case AppAddIn.AddType.AddTypeEnd    ' 終点の場合
                            points(0) = CType(splitShape, LineShape).StartPoint
                            points(1) = CType(splitShape, LineShape).EndPoint
                            points(2) = pointParam4.Point
                    End Select
                    ' The line is replaced, not edited: it is deleted and a new three-point
                    ' polyline is added to the current drawing.
                    CType(splitShape, LineShape).Delete()
                    drawing.Shapes.AddPolyline(points)
                Else
                    Dim index As Integer
                    Select Case listParam2.SelectedIndex
                        Case AppAddIn.AddType.AddTypeStart
                            index = 0
                        Case AppAddIn.AddType.AddTypeMiddle
                            ' Middle index is clamped to PointCount - 1. Example: with 4 vertices
                            ' and number 7, the index is 3, so the point goes before the last
                            ' vertex.
                            If CType(splitShape, PolylineShape).PointCount <= intParam3.Value Then
                                index = CType(splitShape, PolylineShape).PointCount - 1
                            Else
                                index = intParam3.Value
                            End If
                        Case AppAddIn.AddType.AddTypeEnd
                            ' Index PointCount appends the point after the last vertex.
                            index = CType(splitShape, PolylineShape).PointCount
                    End Select
                    CType(splitShape, PolylineShape).InsertPoint(index, pointParam4.Point)
                End If
            Case AppAddIn.EditType.EditTypeDelete
                Dim polyline As PolylineShape = CType(shapeParam5.Shape.Shape, PolylineShape)
                Dim index As Integer = 0
                ' A picked point takes priority over a vertex number; the first vertex equal to it
                ' is removed. If none matches, index stays 0, which checkParam prevents by
                ' requiring a match.
                If pointParam6.IsEmpty = False Then
                    For i As Integer = 0 To polyline.PointCount - 1
                        If polyline.Points(i).Equals(pointParam6.Point) = True Then
                            index = i
                            Exit For
                        End If
                    Next
                Else
                    ' Vertex number is clamped to the last vertex. Example: with 5 vertices and
                    ' number 9, index 4 is removed.
                    If polyline.PointCount <= intParam7.Value Then
                        index = polyline.PointCount - 1
                    Else
                        index = intParam7.Value
                    End If
                End If
                polyline.RemovePoint(index)
        End Select
    End Sub

    ''' <summary>スナップON</summary>
    Private Sub pointingSnapStart()
        ' Snapping is forced on, and point-on-shape is added to the user's snap types without
        ' clearing the others.
        Settings.EnableShapeSnap = True
        Settings.ShapeSnapTypes = Settings.ShapeSnapTypes Or ShapeSnapTypes.PointOnShape
    End Sub

    ''' <summary>スナップ設定をユーザの設定に戻す</summary>
    Private Sub pointingSnapEnd()
        ' Writes back the values last stored by userSnapSave.
        Settings.EnableShapeSnap = UserEnableShapeSnap
        Settings.ShapeSnapTypes = UserShapeSnapType
    End Sub

    ''' <summary>スナップ設定のユーザのを取り出す</summary>
    Private Sub userSnapSave()
        ' Must run before pointingSnapStart so the user's own settings are the ones stored.
        UserEnableShapeSnap = Settings.EnableShapeSnap
        UserShapeSnapType = Settings.ShapeSnapTypes
    End Sub
End Class
