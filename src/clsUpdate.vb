' Checks a hosted version list to decide whether a newer release of a program exists, returning
' the newer version text or an empty string. Two overloads turn an assembly or the running
' application into a name and a three-part version and pass them to the name-and-version overload.
' That overload downloads the list into the shared dictionary on every call and then compares the
' versions numerically. A missing network, an unlisted program or any failure gives an empty
' string.
Imports System.Windows
Imports CommonNameTool.clsError
Imports System.Net

Public Class clsUpdate

    ''' <summary>
    ''' Maps each program name to its listed version; it is replaced on each BuildDictionary call,
    ''' so it only holds the most recent download.
    ''' </summary>
    Private Shared dict As Dictionary(Of String, String)
    Private Const VersionFile As String = "http://updates.example/Versions.txt"

    Public Shared Function CheckUpdate(ProgName As String, CurrentVersion As String) As String
        Try
            If Not Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable() Then Return String.Empty
            If Not BuildDictionary() Then Return String.Empty
            If Not dict.ContainsKey(ProgName) Then Return String.Empty

            ' An exact text match needs no numeric compare; otherwise NewExists decides whether
            ' the listed version is newer rather than older.
            If dict(ProgName) = CurrentVersion Then Return String.Empty
            Dim VersionInfo As String = dict(ProgName)
            If Not NewExists(ProgName, CurrentVersion) Then Return String.Empty
            Return VersionInfo

        Catch ex As Exception
            ShowError(ex)
            Return String.Empty
        End Try
    End Function

    Public Shared Function CheckUpdate(assembly As Reflection.Assembly) As String
        Dim Parts() As String = assembly.FullName.Split(",")
        Dim Name As String = Parts(0)
        Dim VersionParts() As String = Parts(1).Split("=")(1).Split(".")
        Dim Ver As String = String.Join(".", VersionParts(0), VersionParts(1), VersionParts(2))
        Return CheckUpdate(Name, Ver)
    End Function

    Public Shared Function CheckUpdate() As String
        Dim Ver As Version = My.Application.Info.Version
        Dim CurrentVersion As String = $"{Ver.Major}.{Ver.Minor}.{Ver.Build}"
        Return CheckUpdate(My.Application.Info.ProductName, CurrentVersion)
    End Function

#Region "Private Members"

    Private Shared Function BuildDictionary() As Boolean
        Dim Exists As Boolean = False
        Try
            dict = New Dictionary(Of String, String)
            Dim wc As New WebClient
            Dim VersionStream As IO.Stream

            Try
                wc.Headers.Add("User-Agent: Other")
                VersionStream = wc.OpenRead(VersionFile)
            Catch ex As Exception
                Return False
            Finally
                wc.Dispose()
            End Try

            ' Disposing the reader closes the download stream too, also when a read throws.
            Using sr As New IO.StreamReader(VersionStream)

                ' Each line must split on whitespace into exactly two parts, name then version;
                ' other lines are skipped. A repeated name makes Add throw, which shows the error
                ' and returns whether any earlier line was added.
                While (sr.Peek() >= 0)
                    Dim parts() As String = sr.ReadLine.Split()
                    If parts.Count = 2 Then
                        dict.Add(parts(0), parts(1))
                        Exists = True
                    End If
                End While

            End Using

        Catch ex As Exception
            ShowError(ex)
        End Try
        Return Exists
    End Function

    Private Shared Function NewExists(ProgName As String, CurrentVersion As String) As Boolean
        Try
            Dim CurrentParts() As String = CurrentVersion.Split(".")
            Dim UpdatedParts() As String = dict(ProgName).Split(".")

            ' Major, minor, then build are compared as integers, and the first unequal part
            ' decides. For example, current 1.2.3 against listed 1.3.0: the majors tie and 2 < 3
            ' returns True. All parts equal falls through to False.
            If CInt(CurrentParts(0)) > CInt(UpdatedParts(0)) Then Return False
            If CInt(CurrentParts(0)) < CInt(UpdatedParts(0)) Then Return True
            If CInt(CurrentParts(1)) > CInt(UpdatedParts(1)) Then Return False
            If CInt(CurrentParts(1)) < CInt(UpdatedParts(1)) Then Return True
            If CInt(CurrentParts(2)) > CInt(UpdatedParts(2)) Then Return False
            If CInt(CurrentParts(2)) < CInt(UpdatedParts(2)) Then Return True

        Catch ex As Exception
            ShowError(ex)
        End Try
        Return False
    End Function

#End Region

End Class
