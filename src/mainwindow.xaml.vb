' Builds a table of alias names, each mapped to a common name, birth year, role and link, and lets
' the user look names up or check a profiler export against it. On load, settings are read first
' and then LoadData creates the table and fills it from the saved XML file if one exists.
' Clipboard text can replace the table's rows, and Save or the closing prompt writes the table
' back to that file. The Check menu starts an asynchronous ProData load whose completion handler
' opens winCheck with the loaded profiles and this table. Every handler that touches m_DataTable
' relies on DefineDatatable having already run from LoadData.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Input

Imports Microsoft.Win32

Imports ProfilerData

''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Partial Public Class MainWindow

   ' User settings file name
   ' ReSharper disable InconsistentNaming
   Private m_DataFile As String
   ''' <summary>
   ''' Set in LoadData; both the Save menu and the closing prompt write to m_DataFile.
   ''' </summary>
   Private m_DataPath As String
   Private m_DataTable As DataTable
   ''' <summary>
   ''' Filled only when a ProData load completes, then handed to winCheck.
   ''' </summary>
   Private m_Dict As Dictionary(Of String, clsProfile)
   Private m_List As ProData.TitleID()
   ''' <summary>
   ''' True from a clipboard extraction until the table is saved; it decides whether closing asks to
   ''' save.
   ''' </summary>
   Private m_NewDataLoaded As Boolean = False
   ''' <summary>
   ''' Reset for each clipboard load, so only the first failing line of that load shows an error.
   ''' </summary>
   Private m_ErrorCount As Integer
   ' ReSharper restore InconsistentNaming

   ' Profiler data object
   Private m_objData As ProData

#Region "Menu handlers"

   Private Sub mnuCheck_Click(sender As Object, e As RoutedEventArgs) Handles mnuCheck.Click

      Try

         Dim obj As New OpenFileDialog

         obj.Filter = "Profiler exports (*.xml)|*.xml"
         obj.FilterIndex = 0
         obj.Title = "Select exported collection"

         ' ShowDialog returns a nullable Boolean, and both Nothing and False skip loading.
         If obj.ShowDialog Then

            ' Initiate data object
            pbarLoad.Visibility = Windows.Visibility.Visible
            m_objData = New ProData

            ' Add event handlers
            AddHandler m_objData.ProgressChanged, AddressOf objData_ProgressChanged
            ' A new ProData is created for each check, so handlers are attached to that instance
            ' before Load starts it; Load only starts the work, and results arrive through
            ' RunWorkerCompleted.
            AddHandler m_objData.RunWorkerCompleted, AddressOf objData_RunWorkerCompleted

            ' Show the progress bar
            txtShowProcessing.Text = "Loading the xml file"
            pbarLoad.Value = 0.0

            ' Start async processing
            m_objData.Load(obj.FileName, "")

         End If

         obj = Nothing

      Catch ex As Exception

         clsError.ShowError(ex)

      End Try

   End Sub

   Private Sub objData_ProgressChanged(sender As Object, e As ProgressChangedEventArgs)

      txtShowProcessing.Text = $"Processing {e.ProgressPercentage}%"
      pbarLoad.Value = e.ProgressPercentage

   End Sub

   Private Sub objData_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)

      ' Results are read before the outcome is tested, so even a cancelled run replaces the stored
      ' dictionary and list.
      m_Dict = m_objData.ProfilerDictionary
      m_List = m_objData.TitleList

      ' A cancelled run still falls through to CheckCollection, while an error returns before it.
      If e.Cancelled Then
         txtShowProcessing.Text = "Aborted!"
      ElseIf e.Error IsNot Nothing Then
         ' An unreadable export is reported, not shown as an empty collection.
         txtShowProcessing.Text = "Loading failed."
         clsError.ShowError(e.Error)
         Return
      Else
         txtShowProcessing.Text = $"{m_Dict.Count} profiles loaded."
         pbarLoad.Value = 100
      End If

      CheckCollection()

   End Sub

   Private Sub CheckCollection()

      Try

         ' The table passed here may hold saved rows or rows just taken from the clipboard.
         Dim win As New winCheck(m_Dict, m_DataTable)

         win.ShowDialog()

      Catch ex As Exception

         clsError.ShowError(ex)

      End Try

   End Sub

   Private Sub mnuHelp_Click(sender As Object, e As RoutedEventArgs) Handles mnuHelp.Click

      Try

         ' The help file is looked for beside the executable; if it is missing, nothing happens.
         Dim strPath = Path.Combine(My.Application.Info.DirectoryPath, "CommonNameTool.chm")

         If File.Exists(strPath) Then
            System.Diagnostics.Process.Start(strPath)
         End If

      Catch ex As Exception

         clsError.ShowError(ex)

      End Try

   End Sub

   Private Sub mnuLoad_Click(sender As Object, e As RoutedEventArgs) Handles mnuLoad.Click

      LoadFromText()

   End Sub

   Private Sub mnuSave_Click(sender As Object, e As RoutedEventArgs) Handles mnuSave.Click

      ' Clearing the flag stops the closing prompt from asking to save again.
      m_DataTable.WriteXml(m_DataFile)
      m_NewDataLoaded = False
      mnuSave.IsEnabled = False

   End Sub

   Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click

      Close()

   End Sub

   Private Sub mnuJolie_Click(sender As Object, e As RoutedEventArgs) Handles mnuJolie.Click

      Try

         Dim win As New winJolieSettings

         win.ShowDialog()

      Catch ex As Exception

         clsError.ShowError(ex)

      End Try

   End Sub

#End Region

   ' Initiate datatable and columns
   Private Sub DefineDatatable()

      Try

         ' The columns must exist before ReadXml in LoadData so the saved rows map onto them.
         m_DataTable = New DataTable("CommonName")

         Dim nameColumn As New DataColumn("Name", System.Type.GetType("System.String"))
         Dim birthColumn As New DataColumn("BirthYear", System.Type.GetType("System.String"))
         Dim roleColumn As New DataColumn("Role", System.Type.GetType("System.String"))
         Dim commonColumn As New DataColumn("CommonName", System.Type.GetType("System.String"))
         Dim linkColumn As New DataColumn("Link", System.Type.GetType("System.String"))

         m_DataTable.Columns.Add(nameColumn)
         m_DataTable.Columns.Add(birthColumn)
         m_DataTable.Columns.Add(roleColumn)
         m_DataTable.Columns.Add(commonColumn)
         m_DataTable.Columns.Add(linkColumn)

      Catch ex As Exception

         clsError.ShowError(ex)

      End Try

   End Sub

   ' Create relevant reference data from the input line
   Private Sub ExtractNameEntry(line As String)

      Try

         Dim birthYear = String.Empty

         ' Find actor / actress name
         Dim pos1 = line.IndexOf("]")
         ' Worked example for a line whose quoted part is "x" and whose text after the first ]
         ' reads "Name (1950) - Actress: N1 / N2[/a]". The split on quotes gives a link of x, and
         ' rightPart is that text with [/a] removed.
         Dim rightPart = line.Substring(pos1 + 1).Replace("[/a]", "")
         Dim linkPartStrings = line.Split(ControlChars.Quote)
         Dim link = linkPartStrings(1)

         ' Get birth year from name string
         Dim pos2 = rightPart.IndexOf(" - ") + 1
         Dim pos3 = rightPart.IndexOf(":")
         Dim commonName = rightPart.Substring(0, pos2 - 1)

         If commonName.Contains("(") Then
            birthYear = commonName.Substring(commonName.IndexOf("(") + 1, 4)
            commonName = commonName.Substring(0, commonName.IndexOf("(")).Trim
         End If

         Dim role As String
         ' In the example, this takes 8 characters from index 13, " Actress", which gives
         ' "actress" and therefore the role Actor.
         Dim subRole = rightPart.Substring(pos2 + 1, pos3 - pos2 - 1).Trim.ToLower

         If subRole.Contains("actor") OrElse subRole.Contains("actress") Then
            role = "Actor"
         Else
            role = "Crew"
         End If

         ' Find names
         Dim nameString = rightPart.Substring(pos3 + 1)
         ' Each slash-separated alias becomes its own row sharing the common name, year, role and
         ' link; the example adds rows N1 and N2.
         Dim names = nameString.Split("/"c)

         For Each Name As String In names

            Dim row As DataRow = m_DataTable.NewRow()

            row.Item("Name") = Name.Trim
            row.Item("BirthYear") = birthYear
            row.Item("Role") = role
            row.Item("CommonName") = commonName
            row.Item("Link") = link

            m_DataTable.Rows.Add(row)

         Next

      Catch ex As Exception

         ' Each exception skips only its own line, and later failures in the same load are counted
         ' silently.
         m_ErrorCount += 1

         If m_ErrorCount = 1 Then
            clsError.ShowError(ex)
         End If

      End Try

   End Sub

   Private Sub LoadData()

      Try

         ' Initiate datatable
         DefineDatatable()

         ' ReSharper disable once StringLiteralTypo
         m_DataPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Solnovia Ixvaza\CommonNameTool\"
         ' The folder is created when missing so a later WriteXml to m_DataFile has somewhere to
         ' write.
         m_DataFile = m_DataPath & "CommonNames.xml"

         If File.Exists(m_DataFile) Then

            m_DataTable.ReadXml(m_DataFile)

            txtStatus.Text = $"{m_DataTable.Rows.Count} names loaded from saved data."
            ' Check stays disabled until the table has rows from the saved file or the clipboard.
            mnuCheck.IsEnabled = True

         Else

            If Not Directory.Exists(m_DataPath) Then
               Directory.CreateDirectory(m_DataPath)
            End If

         End If

         mnuTop.IsEnabled = True

      Catch ex As Exception

         clsError.ShowError(ex)

      End Try

   End Sub

   Private Sub LoadFromText()

      Try

         ' Initiate datatable
         m_DataTable.Clear()
         m_ErrorCount = 0

         ' Processing data
         Dim textBuf = Clipboard.GetText.Replace(ControlChars.Lf, String.Empty)

         Dim lines = textBuf.Split(ControlChars.Cr)

         For Each line As String In lines

            ' Only lines beginning exactly with "[a href" are parsed, and other lines are ignored.
            If line.StartsWith("[a href") Then
               ExtractNameEntry(line)
            End If

         Next

         txtStatus.Text = $"{m_DataTable.Rows.Count} names extracted from clipboard."
         m_NewDataLoaded = True
         mnuSave.IsEnabled = True

         mnuCheck.IsEnabled = True

      Catch ex As Exception

         clsError.ShowError(ex)

      End Try

   End Sub

   ' Allow save of user settings when tool is closing
   Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

      Try

         ' Saving through the menu clears the flag, so the question appears only for unsaved
         ' clipboard data.
         If m_NewDataLoaded Then
            If MessageBox.Show("Save data?", "CommonNameScrubber", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
               m_DataTable.WriteXml(m_DataFile)
            End If
         End If

         ' Settings are saved whether or not the table was written.
         clsSettings.Save()

      Catch ex As Exception

         clsError.ShowError(ex)

      End Try

   End Sub

   ' Initiate ui when tool is starting
   Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

      clsSettings.Load()
      LoadData()

   End Sub

   Private Sub mnuAbout_Click(sender As Object, e As RoutedEventArgs) Handles mnuAbout.Click

      Dim win As New winAbout()

      win.ShowDialog()

   End Sub

   Private Sub txtTest_KeyUp(sender As Object, e As KeyEventArgs) Handles txtTest.KeyUp

      If e.Key = Input.Key.Enter Then

         ' Single quotes are doubled so the name stays one string literal in the Select filter,
         ' which matches the trimmed text exactly.
         Dim criteria = $"Name = '{txtTest.Text.Trim.Replace("'", "''")}'"
         Dim rows = m_DataTable.Select(criteria)

         ' The same alias can appear on several rows, for example under different common names,
         ' which gives "Multiple matches."
         Select Case rows.Count
            Case 0
               txtResult.Text = "No match found!"
            Case 1
               Dim CommonName = CStr(rows(0).Item("CommonName"))
               Dim Role = CStr(rows(0).Item("Role"))
               Dim BirthYear = CStr(rows(0).Item("BirthYear"))

               ' BirthYear is empty for entries whose common name had no "(" part.
               If BirthYear = String.Empty Then
                  txtResult.Text = $"Common name is {CommonName} [{Role}]"
               Else
                  txtResult.Text = $"Common name is {CommonName} ({BirthYear}) [{Role}]"
               End If
            Case Else
               txtResult.Text = "Multiple matches."
         End Select

      End If

   End Sub

End Class
