Imports System.Windows
Imports CommonNameTool.clsError
Imports CommonNameTool.clsUpdate
Imports System.IO

Public Class winAbout

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

    Private Sub hlink_RequestNavigate(sender As Object, e As Navigation.RequestNavigateEventArgs) Handles hlink.RequestNavigate
        Try
            Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
            e.Handled = True
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub winAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            ' The executable's last write time is shown beside the version as its date.
            Dim FileDate As Date = New IO.FileInfo(Reflection.Assembly.GetExecutingAssembly.Location).LastWriteTime

            txtProgram.Text = My.Application.Info.ProductName
            Dim Ver As Version = My.Application.Info.Version
            txtVersion.Text = $"Version {Ver.Major}.{Ver.Minor}.{Ver.Build} {FileDate.ToShortDateString}"

            txtCopyright.Text = My.Application.Info.Copyright

            Dim Update As String = CheckUpdate()
            If Update = String.Empty Then
                brdCurrent.Visibility = Visibility.Visible
                Return
            End If

            brdNewVersion.Visibility = Visibility.Visible
            txtNewVer.Text = $"Version {Update} is available."

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

End Class
