''' <summary>
''' Performs one synchronisation pass against the local SQL Server database chosen by
''' SperrstundIS.Settings and reports progress through the Log event, which cSSIS writes to its log
''' file. CheckToDoSync consumes a one-shot request flag stored in s_UserOption. Sync_Run records
''' this device in s_Devices, logs the MandantNam values and runs the merge component for the
''' configured SQL Server version three times. Merge messages from each versioned Sync class go to
''' the debug logger and to Log. A running flag makes Sync_Run refuse overlapping calls, and
''' cSSIS.IsRunning reads it through pIsRunning.
''' </summary>
Public Class SSIS_Sync


#Region "Events"

    Public Event Log(Message As String)

#End Region

#Region "Variables"

    ''' <summary>
    ''' True only while Sync_Run is inside its pass; it is cleared even after an exception, because
    ''' the catch does not rethrow.
    ''' </summary>
    Private _bRunning As Boolean = False

    Private _Sync2005 As ssissync2005.Sync = Nothing
    Private _Sync2008 As ssissync2008.Sync = Nothing
    Private _Sync2012 As ssissync2012.Sync = Nothing
    Private _Sync2016 As ssissync2016.Sync = Nothing
    Private _Sync2017 As ssissync2017.Sync = Nothing


#End Region


#Region "Interface"

    Public ReadOnly Property pIsRunning As Boolean
        Get
            Return _bRunning
        End Get
    End Property


    ''' <summary>
    ''' The connection string comes from the Settings singleton, so the database queried is the one
    ''' whose settings path cSSIS.DoWork last passed to Settings.Create.
    ''' </summary>
    Public Function CheckToDoSync() As Boolean
        Dim iMS As Integer = 0
        Dim bResult As Boolean = False

        Using oDB As New SqlClient.SqlConnection(SperrstundIS.Settings.GetInstance.DB.LocalDBPath)
            oDB.Open()
            Using oCMD As New SqlClient.SqlCommand("SELECT numericValue FROM s_UserOption WHERE MandantID='SYNC' AND ID='SYNC' AND UserID='SYNC'", oDB)
                Dim oDR As SqlClient.SqlDataReader

                oDR = oCMD.ExecuteReader
                If Not (oDR Is Nothing) Then
                    If oDR.Read = True Then
                        iMS = CInt(oDR.Item("numericValue"))
                    End If
                    oDR.Close()
                End If

                ' The flag is consumed on read. A stored value of 1 returns True once and is reset
                ' to 0, so the next call returns False until the value is set again. A missing row
                ' leaves iMS at 0.
                If iMS > 0 Then
                    bResult = True

                    oCMD.CommandText = "UPDATE s_UserOption SET numericValue=0 WHERE MandantID='SYNC' AND ID='SYNC' AND UserID='SYNC'"
                    oCMD.ExecuteNonQuery()

                End If

            End Using
            oDB.Close()

        End Using

        Return bResult
    End Function

    ''' <summary>
    ''' Returns False both when a pass is already running and when the pass threw; it returns True
    ''' only after all three merges finish without an exception.
    ''' </summary>
    Public Function Sync_Run(SQLVersion As SSIS_Settings.eSQLVersion) As Boolean
        Dim bOkay As Boolean = False
        Dim iDurchgang As Integer

        If _bRunning Then Return False

        _bRunning = True
        Try


            SperrstundIS.Logger.log.Debug(SperrstundIS.Logger.App.Downloader, Me, "Sync_Run", "Start", Nothing)

            SyncTimeStation()

            ' The full merge runs three times whatever result text the previous pass returned,
            ' each time with a new merge object.
            For iDurchgang = 1 To 3 'das selbe 3x machen

                SyncDB(SQLVersion)

            Next

            SperrstundIS.Logger.log.Debug(SperrstundIS.Logger.App.Downloader, Me, "Sync_Run", "Fertig", Nothing)

            ' The two empty messages become two blank, time-stamped lines in the cSSIS log file,
            ' separating this pass from later output.
            RaiseEvent Log("")
            RaiseEvent Log("")

            bOkay = True
        Catch ex As Exception
            ' Errors go straight to the event log, not through Log, so they do not appear in the
            ' log file.
            SSIS_Service.LogEvent("Allgemeiner Fehler" & vbNewLine & ex.Message, EventLogEntryType.Error)
        End Try
        _bRunning = False

        Return bOkay
    End Function


#End Region

#Region "DLL Events"

#End Region

#Region "Private"

    ''' <summary>
    ''' Any version not listed, such as NoSQLServer, keeps this default text, which is then logged
    ''' as the result.
    ''' </summary>
    Private Sub SyncDB(SQLVersion As SSIS_Settings.eSQLVersion)
        Dim strResult As String = "kein gültiger SQL-Server"

        Select Case SQLVersion
            Case SSIS_Settings.eSQLVersion.SQL2005
                ' If MergeDB throws, the reset below is skipped, so the next call reuses that
                ' instance with its handler still attached.
                If _Sync2005 Is Nothing Then
                    _Sync2005 = New ssissync2005.Sync
                    AddHandler _Sync2005.MergeEvent, AddressOf MergeEvent_Sync2005
                End If
                strResult = _Sync2005.MergeDB
                RemoveHandler _Sync2005.MergeEvent, AddressOf MergeEvent_Sync2005

                ' Disposing and clearing after each merge gives every pass of Sync_Run a new
                ' instance.
                _Sync2005.Dispose()
                _Sync2005 = Nothing
            Case SSIS_Settings.eSQLVersion.SQL2008
                If _Sync2008 Is Nothing Then
                    _Sync2008 = New ssissync2008.Sync
                    AddHandler _Sync2008.MergeEvent, AddressOf MergeEvent_Sync2008
                End If
                strResult = _Sync2008.MergeDB
                RemoveHandler _Sync2008.MergeEvent, AddressOf MergeEvent_Sync2008

                _Sync2008.Dispose()
                _Sync2008 = Nothing
            Case SSIS_Settings.eSQLVersion.SQL2012
                If _Sync2012 Is Nothing Then
                    _Sync2012 = New ssissync2012.Sync
                    AddHandler _Sync2012.MergeEvent, AddressOf MergeEvent_Sync2012
                End If
                strResult = _Sync2012.MergeDB
                RemoveHandler _Sync2012.MergeEvent, AddressOf MergeEvent_Sync2012

                _Sync2012.Dispose()
                _Sync2012 = Nothing
            Case SSIS_Settings.eSQLVersion.SQL2016
                If _Sync2016 Is Nothing Then
                    _Sync2016 = New ssissync2016.Sync
                    AddHandler _Sync2016.MergeEvent, AddressOf MergeEvent_Sync2016
                End If
                strResult = _Sync2016.MergeDB
                RemoveHandler _Sync2016.MergeEvent, AddressOf MergeEvent_Sync2016

                _Sync2016.Dispose()
                _Sync2016 = Nothing
            Case SSIS_Settings.eSQLVersion.SQL2017
                If _Sync2017 Is Nothing Then
                    _Sync2017 = New ssissync2017.Sync
                    AddHandler _Sync2017.MergeEvent, AddressOf MergeEvent_Sync2017
                End If
                strResult = _Sync2017.MergeDB
                RemoveHandler _Sync2017.MergeEvent, AddressOf MergeEvent_Sync2017

                _Sync2017.Dispose()
                _Sync2017 = Nothing
        End Select

        RaiseEvent Log(strResult)
    End Sub

    Private Sub MergeEvent_DLL(sender As Object, Message As String)
        RaiseEvent Log(Message)
    End Sub

    ''' <summary>
    ''' The five handlers are identical except for the event argument type of each versioned
    ''' assembly.
    ''' </summary>
    Sub MergeEvent_Sync2005(ByVal sender As Object, ByVal e As ssissync2005.MessageEventArgs)
        SperrstundIS.Logger.log.Debug(SperrstundIS.Logger.App.Downloader, Me, "Sync", e.Msg, Nothing)

        RaiseEvent Log(e.Msg)
    End Sub

    Sub MergeEvent_Sync2008(ByVal sender As Object, ByVal e As ssissync2008.MessageEventArgs)
        SperrstundIS.Logger.log.Debug(SperrstundIS.Logger.App.Downloader, Me, "Sync", e.Msg, Nothing)

        RaiseEvent Log(e.Msg)
    End Sub

    Sub MergeEvent_Sync2012(ByVal sender As Object, ByVal e As ssissync2012.MessageEventArgs)
        SperrstundIS.Logger.log.Debug(SperrstundIS.Logger.App.Downloader, Me, "Sync", e.Msg, Nothing)

        RaiseEvent Log(e.Msg)
    End Sub

    Sub MergeEvent_Sync2016(ByVal sender As Object, ByVal e As ssissync2016.MessageEventArgs)
        SperrstundIS.Logger.log.Debug(SperrstundIS.Logger.App.Downloader, Me, "Sync", e.Msg, Nothing)

        RaiseEvent Log(e.Msg)
    End Sub

    Sub MergeEvent_Sync2017(ByVal sender As Object, ByVal e As ssissync2017.MessageEventArgs)
        SperrstundIS.Logger.log.Debug(SperrstundIS.Logger.App.Downloader, Me, "Sync", e.Msg, Nothing)

        RaiseEvent Log(e.Msg)
    End Sub

    Private Function SyncTimeStation() As Boolean
        Dim bOkay As Boolean = False

        If SperrstundIS.Settings.GetInstance.Common.DeviceID <> "" Then
            Using oDB As New SqlClient.SqlConnection(SperrstundIS.Settings.GetInstance.DB.LocalDBPath)
                oDB.Open()
                Using oCMD As New SqlClient.SqlCommand("SELECT ID FROM s_Devices WHERE ID=@ID", oDB)
                    oCMD.Parameters.AddWithValue("@ID", SperrstundIS.Settings.GetInstance.Common.DeviceID)

                    Dim oDR As SqlClient.SqlDataReader

                    oDR = oCMD.ExecuteReader
                    If Not (oDR Is Nothing) Then
                        If oDR.Read = True Then
                            bOkay = True
                        End If
                        oDR.Close()
                    End If

                    If bOkay Then
                        ' The timestamp is sent as text in dd.MM.yyyy HH:mm:ss form and parsed by
                        ' CONVERT style 104, the day.month.year layout, so the server's language
                        ' setting does not change how it is read.
                        oCMD.CommandText = "UPDATE s_Devices SET LstUser='Service', LstSync=CONVERT(DATETIME, @LstSync, 104) WHERE ID=@ID"
                        oCMD.Parameters.AddWithValue("@LstSync", Now.ToString("dd.MM.yyyy HH:mm:ss"))
                        oCMD.ExecuteNonQuery()
                    Else
                        If SperrstundIS.Settings.GetInstance.Common.DeviceID <> "" Then
                            oCMD.CommandText = "INSERT INTO s_Devices (ID, Name, Version, Locked, LstUser, LstSync, Note) VALUES (@ID, @Name, '', 0, 'Service', CONVERT(DATETIME, @LstSync, 104), '')"
                            oCMD.Parameters.AddWithValue("@Name", If(SperrstundIS.Settings.GetInstance.Common.DeviceName, ""))
                            oCMD.Parameters.AddWithValue("@LstSync", Now.ToString("dd.MM.yyyy HH:mm:ss"))
                            oCMD.ExecuteNonQuery()
                        End If
                    End If

                    ' The earlier parameters stay attached but this query does not use them; each
                    ' MandantNam row is logged between arrow markers.
                    oCMD.CommandText = "SELECT MandantNam FROM s_Mandant"
                    oDR = oCMD.ExecuteReader
                    If Not (oDR Is Nothing) Then
                        While oDR.Read
                            RaiseEvent Log("==========>" & oDR.Item("MandantNam").ToString & "<==========")
                        End While
                    End If
                    oDR.Close()
                End Using

                oDB.Close()
            End Using
        End If


        Return True
    End Function


#End Region

End Class
