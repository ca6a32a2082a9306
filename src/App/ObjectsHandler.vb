''' <summary>
''' Type of the field OH; nothing in the mod creates or uses it yet.
''' </summary>
Public Class ObjectsHandler
End Class
