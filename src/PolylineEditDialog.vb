''' <summary>
''' A class with no members: no fields, properties or methods.
''' </summary>
Public Class PolylineEditDialog

End Class
