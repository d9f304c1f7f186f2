Public Class clsError

    ''' <summary>
    ''' Shows the exception's message; callable from a worker thread too.
    ''' </summary>
    Public Shared Sub ShowError(ex As Exception)
        MessageBox.Show(ex.Message, "CommonNameTool", MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

End Class
