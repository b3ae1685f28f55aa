Namespace Global.SperrstundIS.DB

    ''' <summary>Backs up the database of DB.LocalDBPath on its SQL Server.</summary>
    Public Class MSSQL_DB

        Private ReadOnly _DeviceID As String

        Public Sub New(DeviceID As String)
            _DeviceID = DeviceID
        End Sub

        ''' <summary>
        ''' Writes DeviceID_yyyyMMdd_HHmmss.bak into DB.BackUpPath, or the settings folder when that is
        ''' empty. CopyOnly makes a copy-only backup. Returns "" on success, else the error text.
        ''' </summary>
        Public Function BackUp(CopyOnly As Boolean) As String
            Dim strFolder As String = Settings.GetInstance.DB.BackUpPath

            If strFolder = "" Then strFolder = Settings.GetInstance.SettingsPath

            Try
                Using oDB As New SqlClient.SqlConnection(Settings.GetInstance.DB.LocalDBPath)
                    oDB.Open()
                    Using oCMD As New SqlClient.SqlCommand("BACKUP DATABASE @DB TO DISK = @File" & If(CopyOnly, " WITH COPY_ONLY", ""), oDB)
                        oCMD.Parameters.AddWithValue("@DB", oDB.Database)
                        oCMD.Parameters.AddWithValue("@File", IO.Path.Combine(strFolder, _DeviceID & "_" & Now.ToString("yyyyMMdd_HHmmss") & ".bak"))
                        oCMD.ExecuteNonQuery()
                    End Using
                End Using
            Catch ex As Exception
                Return ex.Message
            End Try

            Return ""
        End Function

    End Class

End Namespace
