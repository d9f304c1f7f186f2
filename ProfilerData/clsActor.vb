''' <summary>
''' Holds one actor's full name, as ProData joins it from name attributes.
''' </summary>
Public Class clsActor
    Public Property FullName As String
End Class
