''' <summary>
''' Application class for the WPF program; it declares no members of its own.
''' </summary>
Class Application

End Class
