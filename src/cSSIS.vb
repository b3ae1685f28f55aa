' Loads one or several settings folders. On each DoWork call from the service timer, it decides
' for each folder whether to synchronise through SSIS_Sync and whether to back up the database.
' SperrstundIS.Settings is a single shared instance, so DoWork switches it to each folder with
' Settings.Create before any database work for that folder. Messages from SSIS_Sync and DoWork go
' to SSIS_Sync.txt in the main settings folder. That file is deleted and reopened at the first
' message of a run and closed at its end, so it normally holds only the latest run that produced
' output.
Imports System.IO
Imports SperrstundIS
Imports WinZendavexTools

Public Class cSSIS


#Region "Variables"

    Private _Okay As Boolean = False
    Private _MainSettingsPath As String
    Private _Settings As New List(Of SSIS_Settings)
    Private _LogFile As String = ""
    Private _LogSW As IO.StreamWriter = Nothing

    Private _mySync As SSIS_Sync

#End Region


#Region "Events"


#End Region


#Region "Interface"

    Public ReadOnly Property Okay As Boolean
        Get
            Return _Okay
        End Get
    End Property


    ''' <summary>
    ''' In Multi mode, every subdirectory that holds SperrstundIS.xml is loaded; otherwise only the
    ''' main folder is. Folders whose SQLVersion is NoSQLServer are dropped. Okay is True, and the
    ''' SSIS_Sync object exists, only when at least one folder remains.
    ''' </summary>
    Public Sub New(SettingsPath As String)

        Dim oSettings As SSIS_Settings


        _LogFile = SettingsPath & "\SSIS_Sync.txt"

        _MainSettingsPath = SettingsPath
        Settings.GetInstance.Create(_MainSettingsPath)


        If Settings.GetInstance.Common.Multi = True Then
            For Each path As String In IO.Directory.GetDirectories(SettingsPath)
                If IO.File.Exists(IO.Path.Combine(path, "SperrstundIS.xml")) = True Then
                    oSettings = New SSIS_Settings(path)

                    SSIS_Service.LogEvent("Multi - Start - " & oSettings.SettingsPath, EventLogEntryType.Information)

                    If oSettings.SQLVersion <> SSIS_Settings.eSQLVersion.NoSQLServer Then
                        _Settings.Add(oSettings)
                    End If
                End If
            Next
        Else
            oSettings = New SSIS_Settings(_MainSettingsPath)
            SSIS_Service.LogEvent("Start - " & _MainSettingsPath & " - " & oSettings.SQLVersion, EventLogEntryType.Information)
            If oSettings.SQLVersion <> SSIS_Settings.eSQLVersion.NoSQLServer Then
                _Settings.Add(oSettings)
            End If
        End If

        If _Settings.Count > 0 Then
            _Okay = True

            _mySync = New SSIS_Sync()
            AddHandler _mySync.Log, AddressOf LogAdd
        End If


        SSIS_Service.LogEvent("SSIS - Start - END - [" & _Settings.Count & "]", EventLogEntryType.Information)

    End Sub

    Public Sub Close()

    End Sub


    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _mySync IsNot Nothing AndAlso _mySync.pIsRunning
        End Get
    End Property

    Public Function DoWork() As Boolean


        Dim bOkay As Boolean
        Dim bBackUp As Boolean = False
        Dim bSync As Boolean = False
        Dim bRun As Boolean = False

        ' A Static local keeps its value between calls on this instance, so a second DoWork
        ' entered while one is running returns False at once.
        Static bInProgress As Boolean = False

        If bInProgress Then
            Return bOkay
        End If
        bInProgress = True


        Try

            Using oxml As New XMLTool(Path.Combine(_MainSettingsPath, "SperrstundIS.xml"))
                ' The Run request is read once from the main settings file and cleared there, so
                ' it forces a sync for every folder in this call only.
                bRun = oxml.pBoolean("Service", "Run")
                If bRun Then oxml.pBoolean("Service", "Run") = False
            End Using


            For Each oSettings As SSIS_Settings In _Settings

                SperrstundIS.Settings.GetInstance.Create(oSettings.SettingsPath)

                ' Or, not OrElse, is used, so CheckToDoSync runs for each folder and consumes its
                ' flag even when the schedule alone already triggers the sync.
                If oSettings.Sync_IsTime() _
                    Or _mySync.CheckToDoSync() Or bRun Then
                    _mySync.Sync_Run(oSettings.SQLVersion)
                    bSync = True
                End If

                If oSettings.DBBackUp_IsTime Then

                    Dim oMsSql As New SperrstundIS.DB.MSSQL_DB(Settings.GetInstance.Common.DeviceID)
                    Dim strResult As String

                    strResult = oMsSql.BackUp(False)
                    ' An empty result string from BackUp means success; any other text is the
                    ' error and is logged.
                    If strResult = "" Then
                        LogAdd("Datenbank wurde erfolgreich gesichert.")
                    Else
                        LogAdd(strResult)
                        LogAdd("Datenbank wurde NICHT gesichert!")
                    End If

                    bBackUp = True
                End If

            Next

            If bSync = True Then
                For Each oSettings As SSIS_Settings In _Settings
                    LogAdd("")
                    LogAdd("================> Next Sync: " & oSettings.Sync_NextTime.ToString("dd.MMM.yyyy HH:mm") & "<=================")
                    LogAdd("================> Next DB-BackUP: " & oSettings.DBBackUp_NextTime.ToString("dd.MMM.yyyy HH:mm") & "<=================")
                    LogAdd("")
                Next
            End If

        Catch ex As Exception
            SSIS_Service.LogEvent("Allgemeiner Fehler" & vbNewLine & ex.Message, EventLogEntryType.Error)
        End Try

        bOkay = bSync Or bBackUp

        Log_Stop()

        bInProgress = False


        Return bOkay
    End Function

#End Region


#Region "DLL Events"


#End Region


#Region "Private"


#Region "Log"
    Private Sub Log_Start()


        If _LogFile = "" Then Exit Sub


        ' Deleting first and then opening in append mode starts each run with a new file; if the
        ' delete fails, the run is appended to the old text.
        If IO.File.Exists(_LogFile) Then
            Try
                IO.File.Delete(_LogFile)
            Catch ex As Exception

            End Try
        End If


        Try
            _LogSW = New StreamWriter(_LogFile, True)
            _LogSW.AutoFlush = True
        Catch ex As Exception
            ' With no writer, LogAdd calls Log_Start again on its next message, so a failed open
            ' is retried for every message.
            _LogSW = Nothing
        End Try

    End Sub

    Private Sub Log_Stop()

        If Not (_LogSW Is Nothing) Then
            LogAdd("==========>LOGEND<==========")

            _LogSW.Close()
            _LogSW.Dispose()
            _LogSW = Nothing
        End If

    End Sub

    Private Sub LogAdd(Message As String)


        Try

            If (_LogSW Is Nothing) Then
                Log_Start()
            End If

            If Not (_LogSW Is Nothing) Then
                _LogSW.WriteLine(Format(Now, "HH:mm:ss") & "|||" & Message)
                _LogSW.Flush()
            End If

        Catch ex As Exception
            SSIS_Service.LogEvent("Fehler beim schreiben ins LogFile!" & vbNewLine & ex.Message & vbNewLine & Message, EventLogEntryType.Error)
        End Try

    End Sub
#End Region

#End Region

End Class
