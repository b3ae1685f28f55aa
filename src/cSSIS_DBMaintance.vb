Option Explicit On
Option Strict On

Imports SperrstundISApp.cApplication
Imports SperrstundISApp.AppEnums

Public Class cSSIS_DBMaintance

    ''' <summary>
    ''' Fired when a message is sent from within the class
    ''' </summary>
    ''' <param name="Message">The message</param>
    Public Event Log(Message As String)
    Dim _App As SperrstundISApp.cApplication
    Dim _bRunning As Boolean = False

    ''' <summary>
    ''' True only when BackupDB succeeds; False if a backup is already running or any step throws.
    ''' </summary>
    Public Function BackUP_Run() As Boolean
        'Check if a backup is running
        If _bRunning Then Return False
        Dim bval As Boolean = False
        _bRunning = True
        Try
            'Do Backup
            _App = New SperrstundISApp.cApplication(Nothing, False)
            _App.Load_Mandant(SperrstundIS.Settings.GetInstance.SettingsPath)
            Dim DBm As SperrstundISApp.cDB_Maintance = CType(_App.pDBFunction(eDBFunction.Maintance), SperrstundISApp.cDB_Maintance)
            ' Forwards backup progress messages as Log events.
            AddHandler DBm.Message, AddressOf Message
            bval = DBm.BackupDB(_App.pPath_SSISData, False)
            RemoveHandler DBm.Message, AddressOf Message
            _App.Close()
            _App.Dispose()
        Catch ex As Exception
            RaiseEvent Log(ex.Message)
        End Try
        ' Reached even after an exception, since the catch takes it, so a failed backup never
        ' blocks later runs.
        _bRunning = False
        Return bval
    End Function
    Private Sub Message(Message As String)
        RaiseEvent Log(Message)
    End Sub
End Class
