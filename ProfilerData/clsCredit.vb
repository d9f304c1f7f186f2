''' <summary>
''' Holds one credited person's full name, joined by ProData from name attributes.
''' </summary>
Public Class clsCredit
    Public Property FullName As String
End Class
