Imports WinZendavexTools

Namespace Global.SperrstundIS

    ''' <summary>
    ''' The settings of the current settings folder, read from its SperrstundIS.xml. One instance is
    ''' shared; Create points it at another folder.
    ''' </summary>
    Public Class Settings

        Private Shared ReadOnly _Instance As New Settings

        Public Shared Function GetInstance() As Settings
            Return _Instance
        End Function

        Public Property SettingsPath As String
        Public ReadOnly Property Common As New cCommon
        Public ReadOnly Property DB As New cDB

        Public Sub Create(Path As String)
            SettingsPath = Path
            Using oxml As New XMLTool(IO.Path.Combine(Path, "SperrstundIS.xml"))
                Common.Multi = oxml.pBoolean("Common", "Multi")
                Common.DeviceID = oxml.pString("Common", "DeviceID")
                Common.DeviceName = oxml.pString("Common", "DeviceName")
                DB.LocalDBPath = oxml.pString("DB", "LocalDBPath")
                DB.ServerDBPath = oxml.pString("DB", "ServerDBPath")
                DB.Publication = oxml.pString("DB", "Publication")
                DB.BackUpPath = oxml.pString("DB", "BackUpPath")
            End Using
        End Sub

        Public Class cCommon
            Public Property Multi As Boolean
            Public Property DeviceID As String
            Public Property DeviceName As String
        End Class

        Public Class cDB
            ''' <summary>SqlClient connection string of the device's own database.</summary>
            Public Property LocalDBPath As String
            ''' <summary>SqlClient connection string of the publisher's database.</summary>
            Public Property ServerDBPath As String
            Public Property Publication As String
            ''' <summary>Folder for backups; empty means the settings folder.</summary>
            Public Property BackUpPath As String
        End Class

    End Class

End Namespace
