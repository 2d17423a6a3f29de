' A Windows Forms updater that checks every second whether a board can be reached, shows its
' firmware and web script versions, and sends firmware or SPIFFS images embedded in the program to
' it through OTAUpdateClient. Timer1_Tick owns the connection state. While the board is found it
' enables both buttons and reads the versions once per connection. When the board is lost it
' resets that flag, so the versions are read again on reconnect. A button click sets updstar, runs
' the upload on a worker task and clears updstar afterwards. Upload messages and progress come
' back through the LogChanged event.
Imports System.Net
Imports System.Reflection
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Threading
Imports System.IO.Compression

Public Class Form1

    Dim filename As String 'file bin da inviare
    ''' <summary>
    ''' True while an upload runs; Timer1_Tick then leaves the button colours and enabled state
    ''' alone, so the buttons stay disabled and keep their upload colours.
    ''' </summary>
    Dim updstar As Boolean
    Dim myip As String
    Private WithEvents Ota As New OTAUpdateClient
    Dim webver As String
    Dim fwver As String
    ''' <summary>
    ''' Set after the versions are read, so the HTTP requests happen on the first tick of a
    ''' connection and not once a second.
    ''' </summary>
    Dim oneshot As Boolean

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        If (Ota.GetEspIPAddress(myip)) Then
            ToolStripStatusLabel1.Text = "Connected: " + myip
            If updstar = False Then
                Button1.BackColor = Color.GreenYellow
                Button2.BackColor = Color.GreenYellow
                Button1.Enabled = True
                Button2.Enabled = True
                If oneshot = False Then
                    oneshot = True
                    Dim ver As String = fw_version()
                    If ver = "" Then
                        Label1.Text = "Current Firmware: unknown"
                    Else
                        Label1.Text = "Current Firmware: " & ver
                    End If
                    Dim wbver As String = web_version()
                    If wbver = "" Then
                        Label2.Text = "Current WebServer: unknown"
                    Else
                        Label2.Text = "Current WebServer: " & wbver
                    End If

                End If
            End If
        Else
            ' Clearing the flag makes the next successful tick read both versions again.
            oneshot = False
            Label1.Text = ""
            Label2.Text = ""
            ToolStripStatusLabel1.Text = "Not found!"
            Button1.BackColor = Color.Yellow
            Button2.BackColor = Color.Yellow
            Button1.Enabled = False
            Button2.Enabled = False
        End If

    End Sub


    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Using d As New Dialog1
            ' Any result other than OK ends the application at once, before the log is loaded or
            ' the timer starts.
            If d.ShowDialog <> DialogResult.OK Then
                End
            End If
        End Using

        Dim assembly As Assembly = Assembly.GetExecutingAssembly()
        RichTextBox1.LoadFile(assembly.GetManifestResourceStream("SMSB121TH_Update.Documento.rtf"), RichTextBoxStreamType.RichText)
        RichTextBox1.AppendText(vbCrLf)
        ' Matches the 0 to 100 range of the Percentage values written in ota_LogChanged.
        ProgressBar1.Maximum = 100
        Timer1.Interval = 1000
        Timer1.Start()
    End Sub

    Private Sub Form1_HelpButtonClicked(sender As Object, e As CancelEventArgs) Handles Me.HelpButtonClicked
        Using d As New AboutBox1
            d.ShowDialog()
        End Using
    End Sub

    Private Sub RichTextBox1_GotFocus(sender As Object, e As EventArgs) Handles RichTextBox1.GotFocus
        Label1.Focus()
    End Sub


    Public Function fw_version() As String
        Try
            Dim client As New WebClient
            Dim infos = client.DownloadString("http://" & OTAUpdateClient.BoardAddress & "/sys")
            Dim dic As Dictionary(Of String, Object) = New JavaScriptSerializer().DeserializeObject(infos)
            If Not dic Is Nothing Then
                ' A reply without a "fw" key throws inside the Try, so the function returns "" and
                ' the label shows unknown.
                Return dic("fw")
            End If
        Catch ex As Exception
        End Try
        Return ""
    End Function


    Public Function web_version() As String
        Dim jsver As String = ""
        Try

            Dim client As New WebClient
            ' The board serves script.js as gzip data, so the raw bytes are decompressed before
            ' they are searched.
            Dim ms As New MemoryStream(client.DownloadData("http://" & OTAUpdateClient.BoardAddress & "/script.js"))
            Using compressStream As New GZipStream(ms, CompressionMode.Decompress)
                Using stream As New StreamReader(compressStream)
                    jsver = stream.ReadToEnd
                End Using
            End Using
            ' For text containing wb="1.2", the piece after wb= starts with "1.2"; splitting it on
            ' the quote gives "", 1.2, …, so index 1 is 1.2. Without wb= there is no index 1, and
            ' the exception returns "".
            jsver = Split(jsver, "wb=")(1)
            jsver = Split(jsver, """")(1)
        Catch ex As Exception
            jsver = ""
        End Try
        Return jsver
    End Function
    Private Sub FirmwareUpdate()

        ' UploadFirmware takes a file path, so the embedded image is first copied to a temporary
        ' file, which is deleted once the upload call returns.
        Dim tmpPath As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\firmware.bin"
        Dim binStream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("SMSB121TH_Update.firmware.bin")
        Dim file As New FileStream(tmpPath, FileMode.Create)
        binStream.CopyTo(file)
        binStream.Close()
        file.Close()
        Ota.UploadFirmware(myip, OTAUpdateClient.BoardAddress, 8266, tmpPath, OTAUpdateClient.OTACommand.FLASH, 0)
        My.Computer.FileSystem.DeleteFile(tmpPath)
        ' Runs on the worker task and keeps updstar set, so the buttons stay disabled for ten more
        ' seconds.
        Thread.Sleep(10000)


    End Sub

    Private Sub SpiffsUpdate()

        Dim tmpPath As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\spiffs.bin"
        Dim binStream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("SMSB121TH_Update.spiffs.bin")
        Dim file As New FileStream(tmpPath, FileMode.Create)
        binStream.CopyTo(file)
        binStream.Close()
        file.Close()
        ' Same steps as FirmwareUpdate, with the SPIFFS image and the SPIFFS command.
        Ota.UploadFirmware(myip, OTAUpdateClient.BoardAddress, 8266, tmpPath, OTAUpdateClient.OTACommand.SPIFFS, 0)
        My.Computer.FileSystem.DeleteFile(tmpPath)
        Thread.Sleep(10000)


    End Sub


    Private Sub ota_LogChanged(ByVal sender As Object, ByVal e As OTAUpdateClient.LogChangedEventArgs) Handles Ota.LogChanged
        ' Ranks not listed here keep the colour left by the previous message.
        Select Case e.Rank
            Case OTAUpdateClient.Rank.Debug

                RichTextBox1.SelectionColor = Color.Black
            Case OTAUpdateClient.Rank.Sucess

                RichTextBox1.SelectionColor = Color.Green

            Case OTAUpdateClient.Rank.Exception_Or_Fail
                RichTextBox1.SelectionColor = Color.Red

        End Select
        Me.ProgressBar1.Value = e.Percentage
        Me.RichTextBox1.SelectionFont = New Font("Consolas", 8)
        Me.RichTextBox1.AppendText(e.Text & vbNewLine)
        RichTextBox1.ScrollToCaret()
    End Sub

    Private Async Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        ProgressBar1.Value = 0
        updstar = True
        Button2.BackColor = Color.Gray
        Button1.BackColor = Color.Orange
        Button1.Enabled = False
        Button2.Enabled = False
        ' The upload blocks only the worker thread; after the Await, code runs on the UI thread
        ' again, and clearing updstar lets the next tick restore the buttons.
        Await Task.Run(Sub() FirmwareUpdate())
        updstar = False

    End Sub

    Private Async Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click

        ProgressBar1.Value = 0
        updstar = True
        Button1.BackColor = Color.Gray
        Button2.BackColor = Color.Orange
        Button1.Enabled = False
        Button2.Enabled = False
        ' Same flow as Button1_Click, with the orange and gray colours swapped between the
        ' buttons.
        Await Task.Run(Sub() SpiffsUpdate())
        updstar = False

    End Sub

End Class
