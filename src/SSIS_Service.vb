' Runs as a Windows service that, on start, picks one of two workers and drives it with a
' System.Timers.Timer that re-arms itself. When RegistryTool.get_String("SperrstundIS", "Server
' Service") returns text, a Server object is polled; otherwise a cSSIS object is polled. Both get
' the Settings folder beside the executable. Each tick stops its timer, calls the worker's DoWork,
' writes the duration to the Application event log and restarts the timer, so runs never overlap.
' OnStop disposes the timers, waits for a running job to end and then closes the worker.
Imports System.Reflection.Assembly
Imports System.ServiceProcess
Imports System.Timers
Imports WinZendavexTools2

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class SSIS_Service
    Inherits ServiceBase

    Dim tTaskSSIS As Timer = Nothing
    Dim tTaskServer As Timer = Nothing

    Dim mySSIS As cSSIS = Nothing
    Dim myServer As Server = Nothing


    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)

        Dim strSettings As String

        Try

            ' Initialisieren

            strSettings = IO.Path.GetDirectoryName(GetExecutingAssembly.GetModules()(0).FullyQualifiedName)
            strSettings = IO.Path.Combine(strSettings, "Settings")

            ' A non-empty string selects server mode; any empty result falls through to the cSSIS
            ' path, so only one of mySSIS and myServer is ever created per start.
            If RegistryTool.get_String("SperrstundIS", "Server Service") <> "" Then
                myServer = New Server(strSettings)
                ' When the worker is not Okay, no timer is created: the service stays started but
                ' idle, with only an error entry written.
                If myServer.Okay Then

                    ' The first server tick comes after 1 second; TimerFired_Server then sets the
                    ' interval to 18000 ms for all later ticks.
                    tTaskServer = New Timer(1000)
                    AddHandler tTaskServer.Elapsed, AddressOf TimerFired_Server
                    With tTaskServer
                        .AutoReset = True
                        .Enabled = True
                        .Start()
                    End With


                    LogEvent("Service gestartet", EventLogEntryType.Warning)
                Else
                    LogEvent("Keine Verbindung zur Datenbank! - Server Service", EventLogEntryType.Error)
                End If

            Else
                mySSIS = New cSSIS(strSettings)

                If mySSIS.Okay Then


                    ' The cSSIS worker is polled every 30 seconds, and cSSIS.DoWork decides
                    ' whether anything is actually due.
                    tTaskSSIS = New Timer(30000)
                    AddHandler tTaskSSIS.Elapsed, AddressOf TimerFired_SSIS
                    With tTaskSSIS
                        .AutoReset = True
                        .Enabled = True
                        .Start()
                    End With


                    LogEvent("Service gestartet", EventLogEntryType.Warning)
                Else
                    LogEvent("Keine Verbindung zur Datenbank! - " & strSettings, EventLogEntryType.Error)
                End If
            End If

        Catch ex As Exception
            LogEvent(ex.Message, EventLogEntryType.Error)

            ' Rethrowing after logging makes the service control manager report the start as
            ' failed.
            Throw ex
        End Try

    End Sub

    Protected Overrides Sub OnStop()

        Try

            ' Timers are stopped before waiting on the workers, so no new tick can enter DoWork
            ' while shutdown waits.
            If Not (tTaskSSIS Is Nothing) Then
                tTaskSSIS.Stop()
                tTaskSSIS.Dispose()
            End If

            If Not (tTaskServer Is Nothing) Then
                tTaskServer.Stop()
                tTaskServer.Dispose()
            End If


            If Not (mySSIS Is Nothing) Then

                ' Wenn SSIS in Progress - Warten
                While mySSIS.IsRunning
                    ' Polls every half second until the current pass ends; there is no timeout, so
                    ' stopping takes as long as the running job.
                    System.Threading.Thread.Sleep(500) ' warten
                End While

                mySSIS.Close()
            End If

            If Not (myServer Is Nothing) Then
                ' Wenn SSIS in Progress - Warten
                While myServer.IsRunning
                    System.Threading.Thread.Sleep(500) ' warten
                End While

                myServer.Close()
            End If

            LogEvent("Service gestoppt", EventLogEntryType.Warning)
        Catch ex As Exception
            LogEvent(ex.Message, EventLogEntryType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Elapsed is raised on a thread-pool thread. Stopping the timer first keeps a long DoWork from
    ''' being entered again by later ticks, and the restart at the end runs after both success and a
    ''' caught exception.
    ''' </summary>
    Private Sub TimerFired_SSIS(sender As Object, e As ElapsedEventArgs)

        Dim dtStart As DateTime = DateTime.Now

        tTaskSSIS.Stop()
        tTaskSSIS.Enabled = False
        Try

            ' The duration is logged only when DoWork returns True, meaning a sync or backup ran,
            ' so idle ticks leave no event log entry.
            If mySSIS.DoWork Then
                Dim ts As TimeSpan = DateTime.Now.Subtract(dtStart)
                Dim strMessage As String

                strMessage = "Sync End" & vbNewLine &
                    "Dauer: "
                ' Only non-zero parts are appended. A run of 62.5 seconds gives "Dauer: 1
                ' Minute(n) 2 Sekunde(n) 500 Millisekunde(n) ".
                If ts.Hours > 0 Then strMessage &= ts.Hours.ToString & " Stunde(n) "
                If ts.Minutes > 0 Then strMessage &= ts.Minutes.ToString & " Minute(n) "
                If ts.Seconds > 0 Then strMessage &= ts.Seconds.ToString & " Sekunde(n) "
                If ts.Milliseconds > 0 Then strMessage &= ts.Milliseconds.ToString & " Millisekunde(n) "
                ' A zero-length run has no parts, so a dash is appended instead.
                If ts.TotalMilliseconds = 0 Then strMessage &= " - "

                LogEvent(strMessage, EventLogEntryType.Information)

            End If
        Catch ex As Exception
            LogEvent("Allgemeiner Fehler" & vbNewLine & ex.Message, EventLogEntryType.Error)
        End Try


        tTaskSSIS.Enabled = True
        tTaskSSIS.Start()

    End Sub

    Private Sub TimerFired_Server(sender As Object, e As ElapsedEventArgs)

        Dim dtStart As DateTime = DateTime.Now

        tTaskServer.Stop()
        tTaskServer.Enabled = False
        Try

            myServer.DoWork()
            Dim ts As TimeSpan = DateTime.Now.Subtract(dtStart)
            Dim strMessage As String

            strMessage = "Work End" & vbNewLine &
                    "Dauer: "
            If ts.Hours > 0 Then strMessage &= ts.Hours.ToString & " Stunde(n) "
            If ts.Minutes > 0 Then strMessage &= ts.Minutes.ToString & " Minute(n) "
            If ts.Seconds > 0 Then strMessage &= ts.Seconds.ToString & " Sekunde(n) "
            If ts.Milliseconds > 0 Then strMessage &= ts.Milliseconds.ToString & " Millisekunde(n) "
            If ts.TotalMilliseconds = 0 Then strMessage &= " - "

            LogEvent(strMessage, EventLogEntryType.Information)

        Catch ex As Exception
            LogEvent("Allgemeiner Fehler" & vbNewLine & ex.Message, EventLogEntryType.Error)
        End Try

        ' Later server runs start 18000 ms after the previous run finished, because the timer
        ' restarts only here.
        tTaskServer.Interval = 18000
        tTaskServer.Enabled = True
        tTaskServer.Start()

    End Sub

    ''' <summary>
    ''' Shared so that SSIS_Sync and cSSIS can write to the same event source. The source is
    ''' registered under the Application log on first use. Every exception is swallowed, including
    ''' missing rights to create the source, so logging never breaks the caller.
    ''' </summary>
    Public Shared Sub LogEvent(ByVal sMessage As String, Optional EntryType As EventLogEntryType = EventLogEntryType.Information)
        Try
            If Not EventLog.SourceExists("SperrstundIS") Then
                EventLog.CreateEventSource("SperrstundIS", "Application")
            End If

            EventLog.WriteEntry("SperrstundIS", sMessage, EntryType)
        Catch ex As Exception
        End Try
    End Sub


#Region "Designer Generated"

    ' Der Dienst überschreibt die Methode "Dispose" des Standardkomponentencontainers.
    ' Garbage Collector wird veranlasst, die Komponente zu entfernen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Bereinigen Sie die vom Benutzer deklarierten 
            ' Komponenten hier durch Aufruf der Dispose-Methode.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Rufen Sie die Dispose-Methode der Basisklasse auf.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' 
    ' Die Haupteinstiegsprozedur des Prozesses.
    ' 
    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Shared Sub Main()

        ' Without a debugger the service is handed to the service control manager; with one,
        ' OnStart and OnStop are called directly so the service can be stepped through in a
        ' console session.
        If (Not System.Diagnostics.Debugger.IsAttached) Then
            Run(New ServiceBase() {New SSIS_Service})
        Else
            Dim service As New SSIS_Service()

            Try
                Console.WriteLine()
                Console.WriteLine("Calling StartService()")
                Console.WriteLine("----------------------")
                service.OnStart(Nothing)
                Console.WriteLine()
                Console.WriteLine("Service running in foreground, pree enter to exit.")
                Console.Read()
                Console.WriteLine("Calling StopService()")
                Console.WriteLine("----------------------")
                service.OnStop()
            Catch ex As Exception
                Throw
            End Try

        End If

    End Sub

    ' Für Designerunterstützung erforderlich
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "SperrstundIS Service"
    End Sub

#End Region

End Class
