''' <summary>
''' Checks how OTAUpdateClient delivers LogChanged from a worker thread: the form's own handler runs
''' later on the form's thread, once messages are pumped, while a handler on an ordinary object and
''' a Shared handler run at once on the raising thread. Each listener writes the id of the thread it
''' ran on into a field, and the test compares those ids with the raising thread.
''' </summary>
Public Class InvokeTests

    Private Shared sharedListenerThread As Integer
    Private ordinaryListenerThread As Integer

    Private Shared Sub SharedListener(sender As Object, e As OTAUpdateClient.LogChangedEventArgs)
        sharedListenerThread = Thread.CurrentThread.ManagedThreadId
    End Sub

    Private Sub OrdinaryListener(sender As Object, e As OTAUpdateClient.LogChangedEventArgs)
        ordinaryListenerThread = Thread.CurrentThread.ManagedThreadId
    End Sub

    <Fact>
    Public Sub RaiseHandsControlListenersToTheirThreadAndCallsOthersDirectly()
        Using form As New Form1
            ' Creating the handle gives the form a thread that its handler can be passed to.
            Dim handle = form.Handle
            ' Form1's own Ota, with Form1.ota_LogChanged attached by Handles, a listener on an
            ' ordinary object and a Shared listener.
            Dim ota = CType(GetType(Form1).GetProperty("Ota", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), OTAUpdateClient)
            AddHandler ota.LogChanged, AddressOf OrdinaryListener
            AddHandler ota.LogChanged, AddressOf SharedListener
            ' VB keeps an event's handlers in a field named after the event plus Event; reading it
            ' hands all three handlers to Raise.
            Dim listeners = CType(GetType(OTAUpdateClient).GetField("LogChangedEvent", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(ota), [Delegate])
            Dim raisingThread As Integer
            Task.Run(Sub()
                         raisingThread = Thread.CurrentThread.ManagedThreadId
                         Raise(listeners, {ota, New OTAUpdateClient.LogChangedEventArgs("from another thread", 40, OTAUpdateClient.Rank.Debug)})
                     End Sub).Wait()
            Assert.Equal(raisingThread, ordinaryListenerThread)
            Assert.Equal(raisingThread, sharedListenerThread)
            ' Before DoEvents the form's line is only queued; after it the text appears and
            ' ProgressBar1 takes the 40 percent.
            Assert.DoesNotContain("from another thread", form.RichTextBox1.Text)
            Application.DoEvents()
            Assert.Contains("from another thread", form.RichTextBox1.Text)
            Assert.Equal(40, form.ProgressBar1.Value)
            ' A Nothing event raises nothing.
            Raise(Nothing, {ota, Nothing})
        End Using
    End Sub

End Class
