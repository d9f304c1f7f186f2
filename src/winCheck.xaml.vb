' Lists cast and crew entries whose profiled name has a different common name in a lookup table.
' The caller passes a dictionary of profiles and that table. On load, the window defines an empty
' result table and starts a background worker that walks every profile, looks up each actor and
' crew name, and adds the matches. Progress updates a status line, and the result table is bound
' to the grid only when the worker completes. The grid's context menu opens a row's link, and
' double-clicking a row passes its ID to a profile selection call.
Imports System.ComponentModel
Imports ProfilerData
Imports System.Data
Imports CommonNameTool.clsError
Imports System.Windows
Imports System.Windows.Controls

Public Class winCheck

    Private WithEvents m_Bgw As BackgroundWorker
    Private m_CommonTable As DataTable
    Private m_DataTable As DataTable
    Private m_Dict As Dictionary(Of String, clsProfile)
    ''' <summary>
    ''' Holds the link found by the last LookupName call, or Nothing. Callers must read it right
    ''' after that call, before the next lookup overwrites it.
    ''' </summary>
    Private m_Link As String

    Public Sub New(Dict As Dictionary(Of String, clsProfile), Table As DataTable)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_Dict = Dict
        m_DataTable = Table
    End Sub

    Private Sub AddToList(Profile As clsProfile, Fullname As String, CommonName As String, Role As String, Link As String)
        Try
            ' This runs on the worker thread. The table is not bound to the grid until the worker
            ' completes, so adding rows here does not touch the UI.
            Dim nRow As DataRow = m_CommonTable.NewRow
            nRow("ID") = Profile.ID
            nRow("Title") = Profile.Title
            nRow("Profiled Name") = Fullname
            nRow("Common Name") = CommonName
            nRow("Role") = Role
            nRow("Link") = Link
            m_CommonTable.Rows.Add(nRow)

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuOpenPost_Click(sender As Object, e As RoutedEventArgs) Handles cmnuOpenPost.Click
        Try
            If grdCommon.SelectedIndex > -1 Then
                Dim LinkValue As Object = DirectCast(grdCommon.SelectedItem, DataRowView).Row("Link")
                If TypeOf LinkValue IsNot DBNull Then
                    Dim LinkUri As Uri = Nothing
                    ' Only absolute http or https addresses are started, so Link text of any other
                    ' form is ignored.
                    If Uri.TryCreate(CStr(LinkValue), UriKind.Absolute, LinkUri) AndAlso
                       (LinkUri.Scheme = Uri.UriSchemeHttp OrElse LinkUri.Scheme = Uri.UriSchemeHttps) Then
                        Process.Start(LinkUri.AbsoluteUri)
                    End If
                End If
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub DefineDataTable()
        Try
            m_CommonTable = New DataTable("DisplayTable")
            Dim IDColumn As New DataColumn("ID", Type.GetType("System.String"))
            Dim TitleColumn As New DataColumn("Title", Type.GetType("System.String"))
            Dim FullNameColumn As New DataColumn("Profiled Name", Type.GetType("System.String"))
            Dim RoleColumn As New DataColumn("Role", Type.GetType("System.String"))
            Dim CommonNameColumn As New DataColumn("Common Name", Type.GetType("System.String"))
            Dim LinkColumn As New DataColumn("Link", Type.GetType("System.String"))
            m_CommonTable.Columns.Add(IDColumn)
            m_CommonTable.Columns.Add(TitleColumn)
            m_CommonTable.Columns.Add(FullNameColumn)
            m_CommonTable.Columns.Add(RoleColumn)
            m_CommonTable.Columns.Add(CommonNameColumn)
            m_CommonTable.Columns.Add(LinkColumn)

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub grdCommon_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles grdCommon.ContextMenuOpening
        Try
            If grdCommon.SelectedIndex > -1 Then
                Dim LinkValue As Object = DirectCast(grdCommon.SelectedItem, DataRowView).Row("Link")
                ' This runs on every menu open, so the Open item follows the row currently
                ' selected. With no selection, the previous enabled state is kept.
                If TypeOf LinkValue Is DBNull Then
                    cmnuOpenPost.IsEnabled = False
                Else
                    cmnuOpenPost.IsEnabled = True
                End If
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub grdCommon_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles grdCommon.MouseDoubleClick
        Try
            Dim drv As DataRowView = DirectCast(grdCommon.SelectedItem, DataRowView)
            If drv IsNot Nothing Then
                ' The ID column is hidden in the grid but is still read here to identify the
                ' profile.
                Dim ID As String = drv.Row("ID")
                If clsSettings.UseHttpJolie Then
                    clsJolie.SelectProfile(ID)
                Else
                    clsProfiler.SelectProfile(ID)
                End If
            End If

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Function LookupName(FullName As String, Role As String) As String
        Dim CommonName As String = String.Empty
        m_Link = Nothing
        Try
            ' Single quotes in the name are doubled for the filter expression, so O'Brien becomes
            ' 'O''Brien'. Role is only ever the literal "Actor" or "Crew" passed from DoWork.
            Dim SelectStr = $"Name = '{FullName.Replace("'", "''")}' AND Role = '{Role}'"
            Dim Rows() As DataRow = m_DataTable.Select(SelectStr)
            ' Zero or several matching rows give no common name. A common name equal to the
            ' profiled name is also treated as no match, so that entry is not listed.
            If Rows.Count = 1 Then
                Dim TableCommonName As String = Rows(0)("CommonName")
                If TableCommonName <> FullName Then
                    CommonName = TableCommonName
                End If
                If TypeOf Rows(0)("Link") IsNot DBNull Then
                    m_Link = Rows(0)("Link")
                End If
            End If

        Catch ex As Exception
            ShowError(ex)
        End Try
        Return CommonName
    End Function

    Private Sub m_Bgw_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_Bgw.DoWork
        Try
            Dim Count As Integer = 0
            For Each Profile As clsProfile In m_Dict.Values
                Count += 1
                ' Every 100 profiles this reports the number of profiles reached, not a
                ' percentage. The final call after the loop reports the full count.
                If Count Mod 100 = 0 Then
                    m_Bgw.ReportProgress(Count)
                End If
                For Each Actor As clsActor In Profile.Actors
                    ' m_Link is set by this LookupName call and passed straight on, so each row
                    ' gets the link from its own lookup.
                    Dim CommonName As String = LookupName(Actor.FullName, "Actor")
                    If CommonName <> String.Empty Then
                        AddToList(Profile, Actor.FullName, CommonName, "Actor", m_Link)
                    End If
                Next
                For Each Credit As clsCredit In Profile.Credits
                    Dim CommonName As String = LookupName(Credit.FullName, "Crew")
                    If CommonName <> String.Empty Then
                        AddToList(Profile, Credit.FullName, CommonName, "Crew", m_Link)
                    End If
                Next
            Next

            m_Bgw.ReportProgress(Count)

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub m_Bgw_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles m_Bgw.ProgressChanged
        ' ProgressPercentage carries the profile count from DoWork, giving text like "Checking 300
        ' of 1250".
        txtStatus.Text = $"Checking {e.ProgressPercentage} of {m_Dict.Count}"
    End Sub

    Private Sub m_Bgw_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_Bgw.RunWorkerCompleted
        Try
            txtStatus.Text &= $" - {m_CommonTable.Rows.Count} entries found."

            grdCommon.ItemsSource = m_CommonTable.DefaultView
            ' Indexes 0 and 5 match ID and Link in the order DefineDataTable adds the columns, so
            ' changing that order changes which columns are hidden.
            grdCommon.Columns(0).Visibility = Visibility.Collapsed
            grdCommon.Columns(5).Visibility = Visibility.Collapsed

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub winCheck_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyUp
        If e.Key = Input.Key.Escape Then Close()
    End Sub

    Private Sub winCheck_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            DefineDataTable()
            m_Bgw = New BackgroundWorker With {
                .WorkerReportsProgress = True
            }
            ' The table must exist before the worker starts, because DoWork adds rows to it.
            m_Bgw.RunWorkerAsync()

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

End Class
