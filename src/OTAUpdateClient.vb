' Uploads a firmware or filesystem image to a board over the network using an invite-then-serve
' handshake. UploadFirmware binds a TCP listener and sends a UDP invitation carrying the command
' number, the listener's port, the file size and the file's MD5. If the reply contains OK, it
' accepts the board's inbound TCP connection and streams the file to it. Progress and errors go
' out through LogChanged, and a background thread running Virtualpercent emits timed percentages
' while the file is sent.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Security.Cryptography
Imports System.Threading

Public Class OTAUpdateClient
    ''' <summary>
    ''' Receive buffer of 101 bytes (VB upper bound 100), reused for both the UDP answer and the
    ''' final TCP acknowledgement; a longer reply is cut to what fits.
    ''' </summary>
    Private rbuff(100) As Byte
    Private _dataSocket As Socket
    Private _commandSocket As Socket
    ''' <summary>
    ''' The board's address: the SMSB121TH_BOARD environment variable, else 192.168.4.1.
    ''' </summary>
    Public Shared ReadOnly BoardAddress As String = If(Environment.GetEnvironmentVariable("SMSB121TH_BOARD"), "192.168.4.1")

    ''' <summary>
    ''' The prefix is the board address up to and including its last dot, so a board at "a.b.c.d"
    ''' matches local addresses starting "a.b.c."; ip is left unchanged when False is returned.
    ''' </summary>
    Public Function GetEspIPAddress(ByRef ip As String) As Boolean
        ' Get the first local address in the board's network (192.168.4.x by default)
        For Each item In Dns.GetHostAddresses(Dns.GetHostName)
            If item.ToString.StartsWith(BoardAddress.Substring(0, BoardAddress.LastIndexOf(".") + 1)) Then
                ip = item.ToString()
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Emits two hex digits per byte, e.g. bytes {10, 255} give "0aff", or "0AFF" with upperCase.
    ''' </summary>
    Public Function ToHex(bytes() As Byte, upperCase As Boolean) As String
        Dim result As StringBuilder = New StringBuilder(bytes.Length * 2)

        For i As Integer = 0 To bytes.Length - 1
            result.Append(bytes(i).ToString(If(upperCase, "X2", "x2")))
        Next

        Return result.ToString()
    End Function

    ''' <summary>
    ''' Hashes the whole payload and returns lowercase hex, which goes into the invitation.
    ''' </summary>
    Public Function MD5Hash(ByVal [data] As Byte()) As String
        Using engine As MD5 = MD5.Create()
            Dim hash_byte As Byte() = engine.ComputeHash([data])

            Return ToHex(hash_byte, False)
        End Using
    End Function

    ''' <summary>
    ''' Written into the invitation as decimal text, so FLASH sends "0", SPIFFS "100" and AUTH
    ''' "200".
    ''' </summary>
    Public Enum OTACommand
        FLASH = 0
        SPIFFS = 100
        AUTH = 200
    End Enum

    Public Enum Rank
        Debug = 0
        Sucess = 1
        Exception_Or_Fail = 2
    End Enum

    Public Class LogChangedEventArgs
        Inherits System.EventArgs
        ''' <summary>
        ''' The calls in this class report values from 5 to 100.
        ''' </summary>
        Public Property Percentage() As Integer
        Public Property Text As String
        Public Property Rank As Integer
        Public Sub New(ByVal t As String, ByVal p As Integer, ByVal r As Integer)
            Percentage = p
            Text = t
            Rank = r
        End Sub
    End Class

    ''' <summary>
    ''' Also raised from the progress thread; Invoke.Raise hands each handler on a control to that
    ''' control's thread.
    ''' </summary>
    Public Event LogChanged(ByVal sender As Object, ByVal e As LogChangedEventArgs)

    ''' <summary>
    ''' Runs synchronously on the caller's thread. With localPort 0 the OS picks a free port, which
    ''' is read back from LocalEndPoint and advertised in the invitation.
    ''' </summary>
    Public Sub UploadFirmware(ByVal localAddress As String, ByVal remoteAddress As String, ByVal remotePort As Integer, ByVal Filename As String, ByVal Command As OTACommand, Optional ByVal localPort As Integer = 0)
        Dim t As Thread = New Thread(New ThreadStart(AddressOf Virtualpercent))
        Dim socket As Socket = Nothing
        Try
            _dataSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            _commandSocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

            Dim Local_IpAdress As IPAddress = IPAddress.Parse(localAddress)

            Raise(LogChangedEvent, {Me, New LogChangedEventArgs("starting response socket...", 5, Rank.Debug)})

            Dim LocalEndPoint As IPEndPoint = New IPEndPoint(Local_IpAdress, localPort)

            _dataSocket.Bind(LocalEndPoint)
            ' The listener must be active before the invitation goes out, because the board
            ' connects back to the advertised port.
            _dataSocket.Listen(1)

            Dim ep As IPEndPoint = TryCast(_dataSocket.LocalEndPoint, IPEndPoint)

            Raise(LogChangedEvent, {Me, New LogChangedEventArgs(String.Format("bound to {0}", ep), 10, Rank.Debug)})

            Dim FileBytes() As Byte = My.Computer.FileSystem.ReadAllBytes(Filename)
            ' For FLASH, port 50000 and a 1024-byte file this gives "0 50000 1024 " plus the MD5
            ' hex, ended by a line feed.
            Dim inviteMessage As String = $"{CInt(Command)} {ep.Port} {FileBytes.Length} {MD5Hash(FileBytes)}" & vbLf

            Raise(LogChangedEvent, {Me, New LogChangedEventArgs("invite message: " + inviteMessage.Trim, 15, Rank.Debug)})


            ' Takes the first resolved address; if none resolves, the IPEndPoint constructor
            ' throws and the Catch block reports it.
            Dim remote_ipAdress = Dns.GetHostAddresses(remoteAddress).FirstOrDefault

            Dim RemoteEndPoint As IPEndPoint = New IPEndPoint(remote_ipAdress, remotePort)

            Raise(LogChangedEvent, {Me, New LogChangedEventArgs(String.Format("remote ip: {0}", remote_ipAdress), 15, Rank.Debug)})

            Raise(LogChangedEvent, {Me, New LogChangedEventArgs("sending invitation...", 20, Rank.Debug)})

            ' With these timeouts, a silent board makes Receive throw after 5 seconds, which also
            ' ends in Catch.
            _commandSocket.ReceiveTimeout = 5000
            _commandSocket.SendTimeout = 5000

            _commandSocket.SendTo(Encoding.ASCII.GetBytes(inviteMessage), RemoteEndPoint)

            Dim received As Integer = _commandSocket.Receive(rbuff)

            Dim text As String = Encoding.ASCII.GetString(rbuff, 0, received).Trim()

            Dim AnswerText As String = ""

            'remove invisible character
            For Each c As Char In text
                If Char.IsLetterOrDigit(c) Then

                    AnswerText &= c

                End If
            Next


            ' The letters-and-digits filter only affects this log line; the acceptance check below
            ' uses the trimmed raw text.
            Raise(LogChangedEvent, {Me, New LogChangedEventArgs("invite answer: " + AnswerText, 25, Rank.Debug)})

            ' A plain substring test, so any reply containing "OK" is accepted.
            If Not text.Contains("OK") Then
                'authentication failed.. invite not accepted
                Raise(LogChangedEvent, {Me, New LogChangedEventArgs("authentication failed!", 100, Rank.Exception_Or_Fail)})
                Return
            End If

            Raise(LogChangedEvent, {Me, New LogChangedEventArgs("authentication correct!", 30, Rank.Debug)})

            _commandSocket.Close()

            Raise(LogChangedEvent, {Me, New LogChangedEventArgs("waiting for device...", 35, Rank.Debug)})

            ' Blocks until the board connects back; no timeout is set on the listener.
            socket = _dataSocket.Accept()

            Raise(LogChangedEvent, {Me, New LogChangedEventArgs("Connected : " + socket.RemoteEndPoint.ToString(), 40, Rank.Debug)})

            socket.SendTimeout = 120000
            socket.ReceiveTimeout = 60000


            Raise(LogChangedEvent, {Me, New LogChangedEventArgs("Sending file...", 50, Rank.Debug)})

            ' Started only here, so the timed percentages cover just the file send.
            t.Start()

            socket.SendFile(Filename)

            t.Abort()

            Raise(LogChangedEvent, {Me, New LogChangedEventArgs("Waiting for transfer completed...", 99, Rank.Debug)})

            ' Any received bytes within the 60-second receive timeout count as completion; their
            ' content is not checked.
            socket.Receive(rbuff)

            Raise(LogChangedEvent, {Me, New LogChangedEventArgs("Success!!", 100, Rank.Sucess)})

            socket.Close()

            _dataSocket.Close()
        Catch ex As Exception
            Raise(LogChangedEvent, {Me, New LogChangedEventArgs("Error: " + ex.Message, 100, Rank.Exception_Or_Fail)})
            If t IsNot Nothing Then
                t.Abort()
            End If
        Finally
            ' Also reached by the early Return and on errors, so no socket stays open.
            If socket IsNot Nothing Then socket.Dispose()
            _dataSocket.Dispose()
            _commandSocket.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Raises one event per second for percentages 50 through 80 (31 events over about 30 seconds),
    ''' regardless of how many bytes have actually been sent.
    ''' </summary>
    Private Sub Virtualpercent()
        For i = 50 To 80
            Raise(LogChangedEvent, {Me, New LogChangedEventArgs("....", i, Rank.Debug)})

            Thread.Sleep(1000)
        Next
    End Sub
End Class
