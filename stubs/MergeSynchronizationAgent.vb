' Stand-in for SQL Server's merge agent, Microsoft.SqlServer.Replication.MergeSynchronizationAgent.
' SQL Server's merge replication is not rebuilt here: Synchronize reports through Status what it
' was asked to merge, and fails when a publisher, subscriber, database or publication is not named.

Namespace Microsoft.SqlServer.Replication

    Public Class StatusEventArgs
        Inherits EventArgs

        Public Property Message As String
        Public Property PercentCompleted As Integer
    End Class

    Public Class MergeSynchronizationAgent

        Public Event Status(sender As Object, e As StatusEventArgs)

        Public Property Publisher As String
        Public Property PublisherDatabase As String
        Public Property Publication As String
        Public Property Subscriber As String
        Public Property SubscriberDatabase As String

        Public Sub Synchronize()
            For Each strName As String In {Publisher, PublisherDatabase, Publication, Subscriber, SubscriberDatabase}
                If String.IsNullOrEmpty(strName) Then
                    Throw New InvalidOperationException("Publisher, subscriber, their databases and the publication must be named.")
                End If
            Next

            RaiseEvent Status(Me, New StatusEventArgs With {.PercentCompleted = 0,
                .Message = "Merge " & Publication & ": " & Publisher & "." & PublisherDatabase & " -> " & Subscriber & "." & SubscriberDatabase})
            RaiseEvent Status(Me, New StatusEventArgs With {.PercentCompleted = 100, .Message = "Merge " & Publication & " completed"})
        End Sub

    End Class

End Namespace
