Imports ProfilerData

Public Class winJolieSettings

    ''' <summary>
    ''' The values are stored in clsSettings only; the main window saves them on closing. Cancel
    ''' (IsCancel) closes without storing.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Dim Port As Integer
        If Not Integer.TryParse(txtPort.Text.Trim, Port) Then
            MessageBox.Show("The port must be a whole number.", Title, MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        clsSettings.UseHttpJolie = chkUseHttpJolie.IsChecked
        clsSettings.JolieServer = txtServer.Text.Trim
        clsSettings.JoliePort = Port
        clsSettings.ProfilerPath = txtProfilerPath.Text.Trim
        Close()
    End Sub

    Private Sub winJolieSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        chkUseHttpJolie.IsChecked = clsSettings.UseHttpJolie
        txtServer.Text = clsSettings.JolieServer
        txtPort.Text = clsSettings.JoliePort
        txtProfilerPath.Text = clsSettings.ProfilerPath
    End Sub

End Class
