''' <summary>
''' One profile read by ProData; Actors and Credits start empty so entries are added directly.
''' </summary>
Public Class clsProfile
    Public Property ID As String
    Public Property Title As String
    Public Property Actors As New List(Of clsActor)
    Public Property Credits As New List(Of clsCredit)
End Class
