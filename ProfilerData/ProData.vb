''' <summary>
''' Reads a collection exported by the Profiler in the background. ProgressChanged carries the
''' percent of profiles read; ProfilerDictionary and TitleList hold the result when the work ends.
''' </summary>
Public Class ProData
    Inherits BackgroundWorker

    Public Class TitleID
        Public Property ID As String
        Public Property Title As String
    End Class

    Public Property ProfilerDictionary As New Dictionary(Of String, clsProfile)
    Public Property TitleList As TitleID() = {}

    Private m_FileName As String
    Private m_CollectionType As String

    Public Sub New()
        WorkerReportsProgress = True
    End Sub

    ''' <summary>
    ''' Starts reading FileName and returns at once. An empty CollectionType keeps every profile.
    ''' </summary>
    Public Sub Load(FileName As String, CollectionType As String)
        m_FileName = FileName
        m_CollectionType = CollectionType
        RunWorkerAsync()
    End Sub

    Protected Overrides Sub OnDoWork(e As DoWorkEventArgs)
        Dim DVDs As List(Of XElement) = XDocument.Load(m_FileName).Root.Elements("DVD").ToList
        Dim Dict As New Dictionary(Of String, clsProfile)
        Dim Titles As New List(Of TitleID)
        Dim LastPercent As Integer = -1

        For Index As Integer = 0 To DVDs.Count - 1
            Dim DVD As XElement = DVDs(Index)
            If m_CollectionType = String.Empty OrElse DVD.Element("CollectionType")?.Value = m_CollectionType Then
                Dim Profile As New clsProfile With {.ID = DVD.Element("ID").Value, .Title = DVD.Element("Title")?.Value}
                ' Only Actor elements are people; a Divider between them is skipped.
                For Each Actor As XElement In DVD.Elements("Actors").Elements("Actor")
                    Profile.Actors.Add(New clsActor With {.FullName = FullName(Actor)})
                Next
                For Each Credit As XElement In DVD.Elements("Credits").Elements("Credit")
                    Profile.Credits.Add(New clsCredit With {.FullName = FullName(Credit)})
                Next
                Dict.Add(Profile.ID, Profile)
                Titles.Add(New TitleID With {.ID = Profile.ID, .Title = Profile.Title})
            End If

            Dim Percent As Integer = (Index + 1) * 100 \ DVDs.Count
            If Percent <> LastPercent Then
                ReportProgress(Percent)
                LastPercent = Percent
            End If
        Next

        ProfilerDictionary = Dict
        TitleList = Titles.ToArray
    End Sub

    ' First, middle and last name joined by single spaces, empty parts left out.
    Private Shared Function FullName(Person As XElement) As String
        Dim Parts = {Person.@FirstName, Person.@MiddleName, Person.@LastName}
        Return String.Join(" ", Parts.Where(Function(Part) Not String.IsNullOrEmpty(Part)))
    End Function

End Class
