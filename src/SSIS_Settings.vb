Imports WinZendavexTools

''' <summary>
''' One settings folder: the version of the SQL Server that DB/LocalDBPath names, and when its next
''' sync and database backup are due. The due times live in memory only.
''' </summary>
Public Class SSIS_Settings

    Public Enum eSQLVersion
        NoSQLServer
        SQL2005
        SQL2008
        SQL2012
        SQL2016
        SQL2017
    End Enum

    Private ReadOnly _SyncInterval As Integer
    Private ReadOnly _BackUpTime As TimeSpan

    Public ReadOnly Property SettingsPath As String
    Public ReadOnly Property SQLVersion As eSQLVersion
    Public ReadOnly Property Sync_NextTime As DateTime
    Public ReadOnly Property DBBackUp_NextTime As DateTime

    ''' <summary>
    ''' Sync is due at once, then every Service/SyncInterval minutes. The backup is due daily at
    ''' Service/BackUpTime (HH:mm), the first time already when today's time has passed.
    ''' </summary>
    Public Sub New(Path As String)
        Dim strLocalDBPath As String

        _SettingsPath = Path
        Using oxml As New XMLTool(IO.Path.Combine(Path, "SperrstundIS.xml"))
            strLocalDBPath = oxml.pString("DB", "LocalDBPath")
            _SyncInterval = CInt(Val(oxml.pString("Service", "SyncInterval")))
            TimeSpan.TryParse(oxml.pString("Service", "BackUpTime"), _BackUpTime)
        End Using

        _SQLVersion = GetSQLVersion(strLocalDBPath)
        _Sync_NextTime = Now
        _DBBackUp_NextTime = Today.Add(_BackUpTime)
    End Sub

    Public Function Sync_IsTime() As Boolean
        If Now < _Sync_NextTime Then Return False

        _Sync_NextTime = Now.AddMinutes(_SyncInterval)
        Return True
    End Function

    Public Function DBBackUp_IsTime() As Boolean
        If Now < _DBBackUp_NextTime Then Return False

        _DBBackUp_NextTime = Today.AddDays(1).Add(_BackUpTime)
        Return True
    End Function

    ''' <summary>
    ''' Major version 9 is 2005, 10 is 2008, 11 and 12 are 2012, 13 is 2016, 14 and up 2017. An
    ''' older server, or none that answers, is NoSQLServer.
    ''' </summary>
    Private Shared Function GetSQLVersion(ConnectionString As String) As eSQLVersion
        Dim iMajor As Integer

        Try
            Using oDB As New SqlClient.SqlConnection(ConnectionString)
                oDB.Open()
                iMajor = CInt(oDB.ServerVersion.Split("."c)(0))
            End Using
        Catch ex As Exception
            Return eSQLVersion.NoSQLServer
        End Try

        Select Case iMajor
            Case 9 : Return eSQLVersion.SQL2005
            Case 10 : Return eSQLVersion.SQL2008
            Case 11, 12 : Return eSQLVersion.SQL2012
            Case 13 : Return eSQLVersion.SQL2016
            Case Is >= 14 : Return eSQLVersion.SQL2017
            Case Else : Return eSQLVersion.NoSQLServer
        End Select
    End Function

End Class
