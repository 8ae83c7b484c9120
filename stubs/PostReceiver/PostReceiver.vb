' Stand-in for the web site that receives the posts, a server that can't be had here. It listens
' on the address given as its argument, such as http://127.0.0.1:8080/, and prints the body of
' every POST it gets.
Module PostReceiver
    Sub Main(ByVal args() As String)
        Dim listener As New System.Net.HttpListener
        listener.Prefixes.Add(args(0))
        listener.Start()
        Console.WriteLine("Listening on " & args(0))
        Do
            Dim context As System.Net.HttpListenerContext = listener.GetContext()
            If context.Request.HttpMethod = "POST" Then
                Using reader As New System.IO.StreamReader(context.Request.InputStream)
                    Console.WriteLine("POST " & context.Request.Url.AbsolutePath)
                    Console.Write(reader.ReadToEnd())
                End Using
            End If
            context.Response.Close()
        Loop
    End Sub
End Module
