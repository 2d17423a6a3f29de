Public Module Invoke
    Public Sub Raise(ByVal [event] As [Delegate], ByVal data As Object())
        If [event] IsNot Nothing Then
            ' Make a copy and iterate each event to ensure that
            ' We handle asynchronous events safely
            For Each listener In [event].GetInvocationList()
                ' A target that does not implement ISynchronizeInvoke gives Nothing and is invoked
                ' directly.
                Dim sync = TryCast(listener.Target, ComponentModel.ISynchronizeInvoke)
                If sync Is Nothing OrElse Not sync.InvokeRequired Then
                    ' Perform a standard dynamic invoke
                    listener.DynamicInvoke(data)
                Else
                    ' The target of the event handling wants to be invoked
                    ' Through its Invoke method in order to deal with threading
                    ' Issues, or it is a Windows Forms control or component
                    sync.BeginInvoke(listener, data)
                End If
            Next
        End If
    End Sub
End Module
