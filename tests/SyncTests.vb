Imports System.Text.RegularExpressions
Imports WinZendavexTools

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

<Collection("SqlServer")>
Public Class SyncTests

    Private ReadOnly F As SqlServerFixture

    Public Sub New(Fixture As SqlServerFixture)
        F = Fixture
    End Sub

    <Fact>
    Public Sub DueSync_WritesDeviceRow_AndLogsMandantsAndMergeResults()
        ' NewSettings defaults the backup time to 23:59, which keeps the backup step out of this
        ' sync run except during that last minute of the day.
        Dim strPath As String = F.NewSettings("due", F.ConnectionString("Due"))
        F.Query("Due", "INSERT INTO s_Mandant (MandantNam) VALUES (@p0)", "Muster GmbH")
        F.Query("Due", "INSERT INTO s_Mandant (MandantNam) VALUES (@p0)", "Beispiel AG")

        Dim oSSIS As New cSSIS(strPath)

        Assert.True(oSSIS.Okay)
        Assert.True(oSSIS.DoWork())
        ' After a due sync, the device row for "Dev-due" holds "Service" as last user and today's
        ' date as last sync.
        Assert.Equal("Service", F.Query("Due", "SELECT LstUser FROM s_Devices WHERE ID=@p0", "Dev-due"))
        Assert.Equal(Today, CDate(F.Query("Due", "SELECT LstSync FROM s_Devices WHERE ID=@p0", "Dev-due")).Date)
        Dim strLog As String = File.ReadAllText(Path.Combine(strPath, "SSIS_Sync.txt"))
        Assert.Contains("==========>Muster GmbH<==========", strLog)
        Assert.Contains("==========>Beispiel AG<==========", strLog)
        ' With two mandants inserted, the log must hold exactly three success lines, so the count
        ' also catches extra or missing merges.
        Assert.Equal(3, Regex.Matches(strLog, "Synchronisation erfolgreich beendet\.").Count)
        Assert.Contains("Next Sync: ", strLog)
    End Sub

    <Fact>
    Public Sub SyncRequests_BySyncRowAndByServiceRun_AreResetAfterUse()
        Dim strPath As String = F.NewSettings("request", F.ConnectionString("Request"))
        Dim oSSIS As New cSSIS(strPath)
        Dim strXml As String = File.ReadAllText(Path.Combine(strPath, "SperrstundIS.xml"))

        ' A root element that is never closed makes the settings unreadable, so DoWork returns
        ' False; restoring the text lets the first sync run at start.
        File.WriteAllText(Path.Combine(strPath, "SperrstundIS.xml"), "<SperrstundIS>")
        Assert.False(oSSIS.DoWork())
        File.WriteAllText(Path.Combine(strPath, "SperrstundIS.xml"), strXml)
        Assert.True(oSSIS.DoWork())
        ' Nothing is requested and the 60-minute interval has not elapsed, so a third call does no
        ' work.
        Assert.False(oSSIS.DoWork())

        ' A SYNC row with numericValue 1 asks for a sync; once used it must read back as 0, so the
        ' request fires only once.
        F.Query("Request", "INSERT INTO s_UserOption (MandantID, ID, UserID, numericValue) VALUES (@p0, @p0, @p0, @p1)", "SYNC", 1)
        Assert.True(oSSIS.DoWork())
        Assert.Equal(0L, F.Query("Request", "SELECT numericValue FROM s_UserOption WHERE ID=@p0", "SYNC"))

        ' Service/Run set to True in the settings forces a sync, and DoWork writes it back to
        ' False, so the following call returns False again.
        Using oxml As New XMLTool(Path.Combine(strPath, "SperrstundIS.xml"))
            oxml.pBoolean("Service", "Run") = True
        End Using
        Assert.True(oSSIS.DoWork())
        Using oxml As New XMLTool(Path.Combine(strPath, "SperrstundIS.xml"))
            Assert.False(oxml.pBoolean("Service", "Run"))
        End Using
        Assert.False(oSSIS.DoWork())
        ' Several syncs of one device must keep a single s_Devices row rather than adding one per
        ' run.
        Assert.Equal(1L, F.Query("Request", "SELECT COUNT(*) FROM s_Devices WHERE ID=@p0", "Dev-request"))
    End Sub

    <Fact>
    Public Sub MultiMode_SyncsEverySubfolderHoldingSettings()
        ' The main folder only switches on multi mode; subfolders a and b carry their own
        ' databases and device IDs Dev-a and Dev-b, and a subfolder without settings must not make
        ' DoWork fail.
        Dim strMain As String = F.NewSettings("multi", "", Multi:=True)
        F.NewSettings("multi/a", F.ConnectionString("MultiA"))
        F.NewSettings("multi/b", F.ConnectionString("MultiB"))
        Directory.CreateDirectory(Path.Combine(strMain, "empty"))

        Assert.True(New cSSIS(strMain).DoWork())
        Assert.Equal("Service", F.Query("MultiA", "SELECT LstUser FROM s_Devices WHERE ID=@p0", "Dev-a"))
        Assert.Equal("Service", F.Query("MultiB", "SELECT LstUser FROM s_Devices WHERE ID=@p0", "Dev-b"))

        Dim oSSIS As New cSSIS(strMain)
        File.WriteAllText(Path.Combine(strMain, "a", "SperrstundIS.xml"), "<SperrstundIS>")
        ' Emptying the event log first ensures the error text found afterwards came from this
        ' DoWork with the broken settings in subfolder a.
        F.TakeEventLog()
        oSSIS.DoWork()
        Assert.Contains("Allgemeiner Fehler", F.TakeEventLog())
    End Sub

    <Fact>
    Public Sub NoReachableSqlServer_IsNotOkay()
        ' Binding port 0 and stopping again yields a loopback port with no listener, so both
        ' classes fail to connect and report Okay False.
        Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oListener.Start()
        Dim iPort As Integer = CType(oListener.LocalEndpoint, Net.IPEndPoint).Port
        oListener.Stop()
        Dim strPath As String = F.NewSettings("offline", F.ConnectionString("Offline", iPort))

        Assert.False(New cSSIS(strPath).Okay)
        Assert.False(New Server(strPath).Okay)
    End Sub

    <Fact>
    Public Sub SQLVersion_FollowsTheServersMajorVersion()
        ' Each server reports a version; only the major number decides the result: 8 gives
        ' NoSQLServer, 9 SQL2005, 10 SQL2008, 12 SQL2012, 13 SQL2016, 15 SQL2017.
        For Each oCase In {("8.0.2039", SSIS_Settings.eSQLVersion.NoSQLServer), ("9.0.1399", SSIS_Settings.eSQLVersion.SQL2005),
                           ("10.50.1600", SSIS_Settings.eSQLVersion.SQL2008), ("12.0.2000", SSIS_Settings.eSQLVersion.SQL2012),
                           ("13.0.1601", SSIS_Settings.eSQLVersion.SQL2016), ("15.0.2000", SSIS_Settings.eSQLVersion.SQL2017)}
            Dim strPath As String = F.NewSettings("version" & oCase.Item1, F.ConnectionString("Version", F.StartServer(oCase.Item1)))
            Assert.Equal(oCase.Item2, New SSIS_Settings(strPath).SQLVersion)
        Next
    End Sub

    <Fact>
    Public Sub Schedule_SyncAtStartThenEveryInterval_BackUpDailyAtItsTime()
        Dim oPassed As New SSIS_Settings(F.NewSettings("passed", F.ConnectionString("Schedule"), BackUpTime:="00:00"))
        Dim oLater As New SSIS_Settings(F.NewSettings("later", F.ConnectionString("Schedule"), BackUpTime:="23:59"))

        Assert.True(oPassed.Sync_IsTime())
        Assert.False(oPassed.Sync_IsTime())
        ' The first check is due at start; the next sync lies one SyncInterval of 60 minutes
        ' ahead.
        Assert.InRange(oPassed.Sync_NextTime, Now.AddMinutes(59), Now.AddMinutes(60))
        Assert.True(oPassed.DBBackUp_IsTime())
        Assert.False(oPassed.DBBackUp_IsTime())
        ' Once the 00:00 backup has run today, the next one is tomorrow at midnight, while 23:59
        ' is still ahead today.
        Assert.Equal(Today.AddDays(1), oPassed.DBBackUp_NextTime)
        Assert.False(oLater.DBBackUp_IsTime())
        Assert.Equal(Today.AddHours(23).AddMinutes(59), oLater.DBBackUp_NextTime)
    End Sub

End Class
