'Stand-in for the update server, which can't be had here: serves the files of a folder over HTTP on a loopback port
'Usage: Update_Server.exe FOLDER PORT    (the launcher reaches it through http_proxy=http://127.0.0.1:PORT)
Module Update_Server
    Sub Main(ByVal Args() As String)
        Dim Served_Folder As String = IO.Path.GetFullPath(Args(0))    'Folder whose files are served
        Dim Obj_Listener As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, CInt(Args(1)))
        Obj_Listener.Start()
        Console.WriteLine("Serving " & Served_Folder & " on http://127.0.0.1:" & Args(1) & "/")
        While True
            Using Obj_Client As System.Net.Sockets.TcpClient = Obj_Listener.AcceptTcpClient()
                Dim Obj_Stream As System.Net.Sockets.NetworkStream = Obj_Client.GetStream()
                Dim Obj_Reader As New IO.StreamReader(Obj_Stream)
                Dim Request_Line() As String = Obj_Reader.ReadLine().Split(" "c)    'Method, URL (absolute when sent to a proxy) and version
                While Obj_Reader.ReadLine() <> ""   'Skip the headers
                End While
                Dim Request_Path As String = New Uri(New Uri("http://127.0.0.1/"), Request_Line(1)).AbsolutePath
                Dim File_Path As String = IO.Path.Combine(Served_Folder, Uri.UnescapeDataString(Request_Path).TrimStart("/"c))
                Dim File_Data As Byte() = New Byte() {}
                Dim Status As String = "404 Not Found"
                If Request_Line(0) = "GET" And IO.File.Exists(File_Path) Then   'Answer with the file at the request's path
                    File_Data = IO.File.ReadAllBytes(File_Path)
                    Status = "200 OK"
                End If
                Dim Header As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 " & Status & vbCrLf & "Content-Length: " & File_Data.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                Obj_Stream.Write(Header, 0, Header.Length)
                Obj_Stream.Write(File_Data, 0, File_Data.Length)
                Console.WriteLine(Request_Line(0) & " " & Request_Path & " " & Status)
            End Using
        End While
    End Sub
End Module
