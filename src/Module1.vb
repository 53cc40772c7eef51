' Exposes both polyline commands to the host; each function is tagged as an add-in with a GUID and
' display names.
Imports RootPro.RCEntities


Public Module Module1

    'Create the Polyline Command
    <Global.RootPro.RCAddin("{1DAE06F8-9147-48AA-923B-182355A3BDCB}", "VB.Net Create Polyline", "Create Polyline Command")> _
    <Global.System.AddIn.AddInAttribute()> _
    Public Function GetCreatePolylineCommand() As RootPro.IRCCommand
        Return New CreatePolylineCommand
    End Function

    'Edit Polyline Command
    <Global.RootPro.RCAddin("{3B03574B-0BA9-4E8E-BEF9-43CBA09311EE}", "VB.Net Edit Polyline Command", "Edit Polyline Command")> _
    <Global.System.AddIn.AddInAttribute()> _
    Public Function GetEditPolylineCommand() As RootPro.IRCCommand
        ' A new command is built on every call, so its fields start from their defaults.
        Return New EditPolylineCommand
    End Function


End Module
