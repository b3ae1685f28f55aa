''' <summary>
''' Checks the backup step of cSSIS and Server with backup time 00:00, which is reached on any day,
''' so the first DoWork is due to back up. A successful backup leaves one .bak file in the settings
''' folder. A backup path that does not exist still makes DoWork return True, but the failure line
''' is logged.
''' </summary>
<Collection("SqlServer")>
Public Class BackUpTests

    Private ReadOnly F As SqlServerFixture

    Public Sub New(Fixture As SqlServerFixture)
        F = Fixture
    End Sub

    <Fact>
    Public Sub DueBackUp_LeavesItsFile_OrLogsWhyNot()
        Dim strPath As String = F.NewSettings("backup", F.ConnectionString("BackUp"), BackUpTime:="00:00")
        Dim strFailed As String = F.NewSettings("failed", F.ConnectionString("BackUp"), BackUpTime:="00:00", BackUpPath:=Path.Combine(F.Root, "missing"))

        Assert.True(New cSSIS(strPath).DoWork())
        ' The file name starts with the device ID, which is "Dev-" plus the folder name, followed
        ' by an underscore.
        Assert.Single(Directory.GetFiles(strPath, "Dev-backup_*.bak"))
        Assert.Contains("Datenbank wurde erfolgreich gesichert.", File.ReadAllText(Path.Combine(strPath, "SSIS_Sync.txt")))

        Assert.True(New cSSIS(strFailed).DoWork())
        Assert.Contains("Datenbank wurde NICHT gesichert!", File.ReadAllText(Path.Combine(strFailed, "SSIS_Sync.txt")))
    End Sub

    <Fact>
    Public Sub Server_BacksUpItsDatabaseWhenDue()
        Dim strPath As String = F.NewSettings("server", F.ConnectionString("ServerBackUp"), BackUpTime:="00:00")
        Dim oServer As New Server(strPath)

        Assert.True(oServer.Okay)
        oServer.DoWork()
        Assert.Single(Directory.GetFiles(strPath, "Dev-server_*.bak"))
    End Sub

End Class
