' Stand-in for the Profiler program and its Jolie plug-in, which can't be had here. It only tells
' which profile it was asked to select:
'   Profiler ID            the Profiler started with a profile ID (clsProfiler)
'   Profiler --jolie PORT  Jolie on 127.0.0.1:PORT, GET /selectprofile?id=ID (clsJolie)
Module Program

    Sub Main(args As String())
        If args.Length = 2 AndAlso args(0) = "--jolie" Then
            Dim Listener As New HttpListener
            Listener.Prefixes.Add($"http://127.0.0.1:{args(1)}/")
            Listener.Start()
            Console.WriteLine($"Jolie stand-in listening on 127.0.0.1:{args(1)}")
            Do
                Dim Context = Listener.GetContext()
                Dim ID As String = Context.Request.QueryString("id")
                If Context.Request.Url.AbsolutePath = "/selectprofile" AndAlso ID IsNot Nothing Then
                    Console.WriteLine($"Select profile {ID}")
                    Context.Response.StatusCode = 200
                Else
                    Context.Response.StatusCode = 404
                End If
                Context.Response.Close()
            Loop
        ElseIf args.Length = 1 Then
            Console.WriteLine($"Select profile {args(0)}")
        Else
            Console.WriteLine("Usage: Profiler ID | Profiler --jolie PORT")
        End If
    End Sub

End Module
