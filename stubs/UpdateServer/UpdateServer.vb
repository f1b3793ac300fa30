' Stand-in for the POS update server (pos-server.example) and the vendor's download site
' (www.vendor-downloads.example, vendor-downloads.example), which the launcher reaches through
' http_proxy. Usage: UpdateServer.exe PORT VERSION. It listens on 127.0.0.1:PORT and answers by path:
' /secure/mobile/getVersion.php, /jre.zip (jre/bin/java.exe, the java stand-in beside this program),
' /pridevel-1.0-SNAPSHOT-distribution.zip (a blank placeholder jar) and /downloads/launcherImage.jpg
' (a blank JPEG); 404 for anything else.
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports Ionic.Zip
Imports Newtonsoft.Json

Module UpdateServer
    Private ReadOnly files As New Dictionary(Of String, Byte())

    Sub Main(args As String())
        Dim jreZip As Byte() = MakeZip("jre/bin/java.exe", File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "java.exe")))
        Dim posZip As Byte() = MakeZip("pridevel-1.0-SNAPSHOT/pridevel-1.0-SNAPSHOT-shaded.jar", New Byte() {})
        files("/jre.zip") = jreZip
        files("/pridevel-1.0-SNAPSHOT-distribution.zip") = posZip
        files("/downloads/launcherImage.jpg") = MakeImage()
        files("/secure/mobile/getVersion.php") = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(New With {
            .id = 1, .version = args(1), .jreCheckSum = Sha256Hex(jreZip), .posCheckSum = Sha256Hex(posZip)}))

        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(Sub() Answer(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    Private Sub Answer(client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            Dim requestLine As String = reader.ReadLine()
            Do While Not String.IsNullOrEmpty(reader.ReadLine())
            Loop
            If requestLine Is Nothing Then Return
            ' Through a proxy the target is the whole URL; otherwise it is the path alone.
            Dim target As String = requestLine.Split(" "c)(1)
            Dim requestPath As String = If(target.StartsWith("/"), target, New Uri(target).AbsolutePath)
            Dim body As Byte() = Nothing
            Dim status As String = If(files.TryGetValue(requestPath, body), "200 OK", "404 Not Found")
            If body Is Nothing Then body = Encoding.ASCII.GetBytes("Not found")
            Console.WriteLine(requestLine & " -> " & status)
            Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf &
                "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            stream.Write(head, 0, head.Length)
            stream.Write(body, 0, body.Length)
        End Using
    End Sub

    Private Function MakeZip(entryName As String, content As Byte()) As Byte()
        Using zip As New ZipFile(), output As New MemoryStream()
            zip.AddEntry(entryName, content)
            zip.Save(output)
            Return output.ToArray()
        End Using
    End Function

    Private Function MakeImage() As Byte()
        Using picture As New Bitmap(400, 300), output As New MemoryStream()
            Using canvas As Graphics = Graphics.FromImage(picture)
                canvas.Clear(Color.White)
            End Using
            picture.Save(output, Imaging.ImageFormat.Jpeg)
            Return output.ToArray()
        End Using
    End Function

    Private Function Sha256Hex(data As Byte()) As String
        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(data)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function
End Module
