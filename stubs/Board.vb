' Stand-in for the SMSB121TH board, a device that is not rebuilt here: a plain console program for
' runs and tests on this machine. On the address in SMSB121TH_BOARD it answers what Form1 and
' OTAUpdateClient ask of the board: GET /sys and GET /script.js on port 80, and the OTA invite on
' UDP port 8266, after which it connects back, reads the image, checks its MD5 and keeps it in its
' working folder as firmware.bin (command 0) or spiffs.bin (command 100).
' Usage: Board <firmware version> <web-server version>
Module Board

    Sub Main(args As String())
        Dim address = IPAddress.Parse(If(Environment.GetEnvironmentVariable("SMSB121TH_BOARD"), "127.0.0.1"))
        Dim http As New HttpListener
        http.Prefixes.Add($"http://{address}:80/")
        http.Start()
        Dim ota As New UdpClient(New IPEndPoint(address, 8266))
        Console.WriteLine($"board on {address}: firmware {args(0)}, web server {args(1)}")
        Call New Threading.Thread(Sub() ServeHttp(http, args(0), args(1))) With {.IsBackground = True}.Start()
        ServeOta(ota)
    End Sub

    Private Sub ServeHttp(http As HttpListener, fw As String, wb As String)
        Do
            Dim ctx = http.GetContext()
            Dim body As Byte() = {}
            Select Case ctx.Request.Url.AbsolutePath
                Case "/sys"
                    body = Encoding.ASCII.GetBytes($"{{""fw"":""{fw}""}}")
                Case "/script.js"
                    ' The board serves its web pages gzip-compressed.
                    Dim ms As New MemoryStream
                    Using gz As New GZipStream(ms, CompressionMode.Compress)
                        Dim js = Encoding.ASCII.GetBytes($"var wb=""{wb}"";" & vbLf)
                        gz.Write(js, 0, js.Length)
                    End Using
                    body = ms.ToArray()
                Case Else
                    ctx.Response.StatusCode = 404
            End Select
            ctx.Response.OutputStream.Write(body, 0, body.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Sub ServeOta(ota As UdpClient)
        Do
            Dim from As IPEndPoint = Nothing
            ' Invite: "<command> <port> <size> <md5>"
            Dim invite = Encoding.ASCII.GetString(ota.Receive(from)).Trim().Split(" "c)
            ota.Send(Encoding.ASCII.GetBytes("OK"), 2, from)
            Using tcp As New TcpClient()
                tcp.Connect(from.Address, CInt(invite(1)))
                Dim stream = tcp.GetStream()
                Dim image(CInt(invite(2)) - 1) As Byte
                Dim got = 0
                Do While got < image.Length
                    Dim n = stream.Read(image, got, image.Length - got)
                    If n = 0 Then Exit Do
                    got += n
                Loop
                Dim md5 = BitConverter.ToString(Security.Cryptography.MD5.Create().ComputeHash(image, 0, got)).Replace("-", "").ToLower()
                Dim ok = got = image.Length AndAlso md5 = invite(3)
                File.WriteAllBytes(If(invite(0) = "100", "spiffs.bin", "firmware.bin"), image)
                Console.WriteLine($"command {invite(0)}: {got} bytes, MD5 {If(ok, "matches", "does not match")}")
                Dim reply = Encoding.ASCII.GetBytes(If(ok, "OK", "Error: MD5 mismatch"))
                stream.Write(reply, 0, reply.Length)
            End Using
        Loop
    End Sub
End Module
