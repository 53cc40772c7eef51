' Stand-in for the CAD host's API: the add-in's entry point and the user's snap settings.

Namespace RootPro.RootProCAD

    ''' <summary>The base of an add-in. The host starts it with Load and shuts it down with Unload.</summary>
    Public MustInherit Class ApplicationEntryPoint
        Public ReadOnly Property CommandManager As New Command.CommandManager
        Public ReadOnly Property ActiveDocument As New Document
        Public ReadOnly Property Settings As New Settings

        Protected Overridable Sub FinishInitialization()
        End Sub

        Protected Overridable Sub OnShutdown()
        End Sub

        Protected MustOverride ReadOnly Property PrimaryCookie As String

        Public Sub Load()
            FinishInitialization()
        End Sub

        Public Sub Unload()
            OnShutdown()
        End Sub
    End Class

    Public Class Settings
        Public Property EnableShapeSnap As Boolean
        Public Property ShapeSnapTypes As ShapeSnapTypes = ShapeSnapTypes.EndPoint
    End Class

    <Flags()>
    Public Enum ShapeSnapTypes
        EndPoint = 1
        PointOnShape = 2
    End Enum

End Namespace

Namespace System.AddIn

    ''' <summary>Marks an add-in class or an add-in's factory function.</summary>
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method)>
    Public NotInheritable Class AddInAttribute
        Inherits Attribute

        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String)
        End Sub

        Public Property Version As String
        Public Property Publisher As String
        Public Property Description As String
    End Class

End Namespace
