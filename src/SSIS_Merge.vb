Imports Microsoft.SqlServer.Replication

''' <summary>
''' The merge shared by the ssissyncNNNN.Sync classes: a merge agent set up from the current
''' settings (subscriber from DB.LocalDBPath, publisher from DB.ServerDBPath, DB.Publication), whose
''' status messages are raised as MergeEvent.
''' </summary>
Public Class SSIS_Merge(Of TArgs As {SSIS_MergeEventArgs, New})
    Implements IDisposable

    ''' <summary>
    ''' Raised once for each Status message the agent reports while MergeDB runs. TArgs is the
    ''' caller's own argument type, so each Sync class hands its handlers its own MessageEventArgs.
    ''' </summary>
    Public Event MergeEvent(sender As Object, e As TArgs)

    ''' <summary>Runs one merge and returns its result as text.</summary>
    Public Function MergeDB() As String
        ' Both connection strings are read anew from the shared Settings on each call, so a later
        ' Settings.Create applies to the next merge. A malformed string throws here, outside the
        ' Try, and so reaches the caller as an exception.
        Dim oLocal As New SqlClient.SqlConnectionStringBuilder(SperrstundIS.Settings.GetInstance.DB.LocalDBPath)
        Dim oServer As New SqlClient.SqlConnectionStringBuilder(SperrstundIS.Settings.GetInstance.DB.ServerDBPath)
        ' Only the server name (DataSource) and database (InitialCatalog) of each connection
        ' string reach the agent. Any other part of those strings is not passed on.
        Dim oAgent As New MergeSynchronizationAgent With {
            .Subscriber = oLocal.DataSource, .SubscriberDatabase = oLocal.InitialCatalog,
            .Publisher = oServer.DataSource, .PublisherDatabase = oServer.InitialCatalog,
            .Publication = SperrstundIS.Settings.GetInstance.DB.Publication}

        ' Each call builds its own agent, so this handler is never removed but is dropped together
        ' with that agent.
        AddHandler oAgent.Status, Sub(sender, e) RaiseEvent MergeEvent(Me, New TArgs With {.Msg = e.Message})
        ' Any exception from Synchronize becomes the returned error text. Callers therefore see a
        ' failed merge only in the string, never as an exception.
        Try
            oAgent.Synchronize()
            Return "Synchronisation erfolgreich beendet."
        Catch ex As Exception
            Return "Fehler bei der Synchronisation: " & ex.Message
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose

    End Sub

End Class

Public Class SSIS_MergeEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' The agent's status message, passed on unchanged.
    ''' </summary>
    Public Property Msg As String
End Class

Namespace Global.ssissync2005
    ''' <summary>
    ''' Each namespace pins TArgs to its own MessageEventArgs while all of them share the merge
    ''' code.
    ''' </summary>
    Public Class Sync : Inherits SperrstundISService.SSIS_Merge(Of MessageEventArgs) : End Class
    Public Class MessageEventArgs : Inherits SperrstundISService.SSIS_MergeEventArgs : End Class
End Namespace

Namespace Global.ssissync2008
    Public Class Sync : Inherits SperrstundISService.SSIS_Merge(Of MessageEventArgs) : End Class
    Public Class MessageEventArgs : Inherits SperrstundISService.SSIS_MergeEventArgs : End Class
End Namespace

Namespace Global.ssissync2012
    Public Class Sync : Inherits SperrstundISService.SSIS_Merge(Of MessageEventArgs) : End Class
    Public Class MessageEventArgs : Inherits SperrstundISService.SSIS_MergeEventArgs : End Class
End Namespace

Namespace Global.ssissync2016
    Public Class Sync : Inherits SperrstundISService.SSIS_Merge(Of MessageEventArgs) : End Class
    Public Class MessageEventArgs : Inherits SperrstundISService.SSIS_MergeEventArgs : End Class
End Namespace

Namespace Global.ssissync2017
    Public Class Sync : Inherits SperrstundISService.SSIS_Merge(Of MessageEventArgs) : End Class
    Public Class MessageEventArgs : Inherits SperrstundISService.SSIS_MergeEventArgs : End Class
End Namespace
