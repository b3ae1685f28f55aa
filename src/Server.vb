''' <summary>
''' Server mode: backs up the database of the server's own settings folder when its backup time is
''' due, and reports the outcome to the event log.
''' </summary>
Public Class Server

    Private ReadOnly _Settings As SSIS_Settings
    Private _IsRunning As Boolean = False

    Public Sub New(SettingsPath As String)
        SperrstundIS.Settings.GetInstance.Create(SettingsPath)
        _Settings = New SSIS_Settings(SettingsPath)
    End Sub

    ''' <summary>True when the server's SQL Server answers.</summary>
    Public ReadOnly Property Okay As Boolean
        Get
            Return _Settings.SQLVersion <> SSIS_Settings.eSQLVersion.NoSQLServer
        End Get
    End Property

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _IsRunning
        End Get
    End Property

    Public Sub DoWork()
        Dim strResult As String

        _IsRunning = True
        Try
            If _Settings.DBBackUp_IsTime Then
                strResult = New SperrstundIS.DB.MSSQL_DB(SperrstundIS.Settings.GetInstance.Common.DeviceID).BackUp(False)
                If strResult = "" Then
                    SSIS_Service.LogEvent("Datenbank wurde erfolgreich gesichert.", EventLogEntryType.Information)
                Else
                    SSIS_Service.LogEvent(strResult & vbNewLine & "Datenbank wurde NICHT gesichert!", EventLogEntryType.Error)
                End If
            End If
        Finally
            _IsRunning = False
        End Try
    End Sub

    Public Sub Close()

    End Sub

End Class
