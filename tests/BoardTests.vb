' Runs against the stand-in board (stubs/), started on SMSB121TH_BOARD (127.0.0.1) for each test.
Public Class BoardTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own fresh temporary folder, used as the Board program's working folder,
    ''' so uploaded firmware.bin and spiffs.bin land there and Dispose removes them.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    ''' <summary>
    ''' xUnit builds a new instance per test, so every test starts its own Board process under mono,
    ''' reporting firmware 2.1.0 and web server 1.4; standard output is redirected so the
    ''' constructor can wait on it.
    ''' </summary>
    Private ReadOnly board As Process = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Board.exe")}"" 2.1.0 1.4") With {.WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardOutput = True})
    ''' <summary>
    ''' Shared because Logged is a Shared handler; it keeps the last log event so
    ''' InviteNotAcceptedEndsInFailure can inspect it after the upload returns.
    ''' </summary>
    Private Shared lastLog As OTAUpdateClient.LogChangedEventArgs

    ''' <summary>
    ''' ReadLine blocks until that line arrives, so no test contacts the board before it listens.
    ''' </summary>
    Public Sub New()
        ' The stand-in prints its first line once it listens.
        board.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Some tests kill the board themselves, hence the HasExited check; waiting for exit first
        ' lets the folder be deleted once the process is gone.
        If Not board.HasExited Then board.Kill()
        board.WaitForExit()
        Directory.Delete(folder, True)
    End Sub

    Private Shared Sub Tick(form As Form1)
        ' Calls the form's private timer handler through reflection with a Nothing sender, instead
        ' of waiting for the timer to fire.
        GetType(Form1).GetMethod("Timer1_Tick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {Nothing, EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub TickFindsTheBoardAndShowsItsVersions()
        Using form As New Form1
            Tick(form)
            Assert.Equal("Connected: 127.0.0.1", form.ToolStripStatusLabel1.Text)
            Assert.Equal("Current Firmware: 2.1.0", form.Label1.Text)
            Assert.Equal("Current WebServer: 1.4", form.Label2.Text)
            Assert.True(form.Button1.Enabled And form.Button2.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub VersionsAreUnknownWhenTheBoardDoesNotAnswer()
        ' The board is gone before the form exists, so the tick finds nothing answering at the
        ' address.
        board.Kill()
        board.WaitForExit()
        Using form As New Form1
            Tick(form)
            Assert.Equal("Current Firmware: unknown", form.Label1.Text)
            Assert.Equal("Current WebServer: unknown", form.Label2.Text)
        End Using
    End Sub

    <Theory>
    <InlineData("FirmwareUpdate", "firmware.bin")>
    <InlineData("SpiffsUpdate", "spiffs.bin")>
    Public Sub UpdateSendsTheEmbeddedImage(job As String, image As String)
        Using form As New Form1, embedded As New MemoryStream
            ' Reading Handle creates the window, so log lines raised on the upload's thread have a
            ' form thread to be passed to.
            Dim handle = form.Handle
            Tick(form)
            ' Runs as Button1_Click and Button2_Click run it, while this thread pumps the log lines.
            Dim upload = Task.Run(Sub() GetType(Form1).GetMethod(job, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, Nothing))
            ' Polling with DoEvents keeps this thread delivering the queued log lines; a plain
            ' upload.Wait here would leave them undelivered.
            Do Until upload.IsCompleted
                Application.DoEvents()
                Thread.Sleep(50)
            Loop
            upload.Wait()
            ' One more pass delivers lines queued after the last poll, including the final result.
            Application.DoEvents()
            Assert.EndsWith("Success!!", form.RichTextBox1.Text.TrimEnd())
            GetType(Form1).Assembly.GetManifestResourceStream("SMSB121TH_Update." & image).CopyTo(embedded)
            ' The board writes the received image under the same name in its working folder, so
            ' its bytes must equal the embedded resource exactly.
            Assert.Equal(embedded.ToArray(), File.ReadAllBytes(Path.Combine(folder, image)))
        End Using
    End Sub

    Private Shared Sub Logged(sender As Object, e As OTAUpdateClient.LogChangedEventArgs)
        lastLog = e
    End Sub

    ''' <summary>
    ''' With "AUTH 1234" the device answers the invite with an authentication request; with Nothing
    ''' nothing ever replies, and the failure text starts with "Error: ".
    ''' </summary>
    <Theory>
    <InlineData("AUTH 1234", "authentication failed!")>
    <InlineData(Nothing, "Error: ")>
    Public Sub InviteNotAcceptedEndsInFailure(answer As String, last As String)
        Dim image = Path.Combine(folder, "image.bin")
        File.WriteAllBytes(image, {1, 2, 3})
        ' Port 0 lets the system choose a free port, which is then passed as the OTA port.
        Using device As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            If answer IsNot Nothing Then
                ' Not awaited: it receives one invite datagram and replies once.
                Task.Run(Sub()
                             Dim from As IPEndPoint = Nothing
                             device.Receive(from)
                             device.Send(Text.Encoding.ASCII.GetBytes(answer), answer.Length, from)
                         End Sub)
            End If
            Dim ota As New OTAUpdateClient
            AddHandler ota.LogChanged, AddressOf Logged
            ' By the time this returns the upload has failed, so lastLog holds its final event.
            ota.UploadFirmware("127.0.0.1", "127.0.0.1", CType(device.Client.LocalEndPoint, IPEndPoint).Port, image, OTAUpdateClient.OTACommand.FLASH)
        End Using
        Assert.StartsWith(last, lastLog.Text)
        Assert.Equal(OTAUpdateClient.Rank.Exception_Or_Fail, CType(lastLog.Rank, OTAUpdateClient.Rank))
        ' Even a failed upload ends at 100 percent, ranked Exception_Or_Fail.
        Assert.Equal(100, lastLog.Percentage)
    End Sub

End Class
