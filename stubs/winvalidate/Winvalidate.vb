' Stand-in for the campus licence server (winvalidate), which this machine lacks. It always refuses:
' the authorizations the Help Desk issued (authorizations.txt: SCIPER, code and ProductId a line) are all
' used, so a request that matches one answers STAT=EMP, and any other STAT=UNK. It never answers a key.
Module Winvalidate
    Sub Main()
        Dim issued As String() = IO.File.ReadAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "authorizations.txt"))
        Dim listener As New Net.HttpListener
        listener.Prefixes.Add("http://*:80/winvalidate/")
        listener.Start()
        Do
            Dim context As Net.HttpListenerContext = listener.GetContext()
            Dim query As Specialized.NameValueCollection = context.Request.QueryString
            Dim answer As String = If(issued.Contains(query("SCIPER") + " " + query("AUTH") + " " + query("PID")), "STAT=EMP", "STAT=UNK")
            Dim bytes As Byte() = Text.Encoding.ASCII.GetBytes(answer)
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub
End Module
