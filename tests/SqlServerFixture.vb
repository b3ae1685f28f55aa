''' <summary>
''' Starts the SQL Server stand-in of stubs/ on a free loopback port, and writes settings folders
''' that point at it. The tests share one instance and run one after another.
''' </summary>
Public Class SqlServerFixture
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ssis-tests-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly _Servers As New List(Of Process)
    Public ReadOnly Port As Integer

    Public Sub New()
        Port = StartServer("14.0.1000")
        ' Mono keeps the event log as files here, one an entry.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(Root, "eventlog"))
    End Sub

    ''' <summary>Returns the event log entries written since the last call, and removes them.</summary>
    Public Function TakeEventLog() As String
        Dim strFolder As String = Path.Combine(Root, "eventlog", "Application")
        If Not Directory.Exists(strFolder) Then Return ""
        Dim strFiles() As String = Directory.GetFiles(strFolder, "*.log")
        Dim strText As String = String.Join(vbLf, Array.ConvertAll(strFiles, AddressOf File.ReadAllText))
        Array.ForEach(strFiles, AddressOf File.Delete)
        Return strText
    End Function

    ''' <summary>Starts one more stand-in that reports the given server version; returns its port.</summary>
    Public Function StartServer(Version As String) As Integer
        Dim oServer As Process = Process.Start(New ProcessStartInfo("mono", String.Join(" ",
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServer.exe"), 0, Path.Combine(Root, "data" & _Servers.Count), Version)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        _Servers.Add(oServer)
        Return CInt(oServer.StandardOutput.ReadLine().Split(":"c)(1))
    End Function

    Public Function ConnectionString(Catalog As String, Optional ServerPort As Integer = 0) As String
        Return "Data Source=127.0.0.1," & If(ServerPort = 0, Port, ServerPort) & ";Initial Catalog=" & Catalog & ";User ID=sa;Password=sa"
    End Function

    ''' <summary>Writes Folder/SperrstundIS.xml (Folder below Root); returns the folder's path.</summary>
    Public Function NewSettings(Folder As String, LocalDBPath As String, Optional BackUpTime As String = "23:59",
                                Optional BackUpPath As String = "", Optional Multi As Boolean = False) As String
        Dim strPath As String = Path.Combine(Root, Folder)

        Directory.CreateDirectory(strPath)
        Call New XElement("SperrstundIS",
            New XElement("Common", New XElement("Multi", Multi), New XElement("DeviceID", "Dev-" & Path.GetFileName(Folder)), New XElement("DeviceName", "Kasse")),
            New XElement("DB", New XElement("LocalDBPath", LocalDBPath), New XElement("ServerDBPath", ConnectionString("Server")),
                         New XElement("Publication", "Pub"), New XElement("BackUpPath", BackUpPath)),
            New XElement("Service", New XElement("Run", False), New XElement("SyncInterval", 60), New XElement("BackUpTime", BackUpTime))).Save(Path.Combine(strPath, "SperrstundIS.xml"))
        Return strPath
    End Function

    ''' <summary>Runs one statement with @p0, @p1, ... bound to Values; returns the first value read.</summary>
    Public Function Query(Catalog As String, Sql As String, ParamArray Values() As Object) As Object
        Using oDB As New SqlClient.SqlConnection(ConnectionString(Catalog))
            oDB.Open()
            Using oCMD As New SqlClient.SqlCommand(Sql, oDB)
                For i As Integer = 0 To Values.Length - 1
                    oCMD.Parameters.AddWithValue("@p" & i, Values(i))
                Next
                Return oCMD.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each oServer As Process In _Servers
            oServer.Kill()
        Next
        Directory.Delete(Root, True)
    End Sub

End Class

<CollectionDefinition("SqlServer")>
Public Class SqlServerCollection
    Implements ICollectionFixture(Of SqlServerFixture)
End Class
