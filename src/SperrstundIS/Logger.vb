Namespace Global.SperrstundIS

    ''' <summary>Writes one line a call into SperrstundIS.log in the current settings folder.</summary>
    Public Class Logger

        Public Enum App
            Downloader
        End Enum

        Public Shared ReadOnly log As New Logger

        Public Sub Debug(oApp As App, Sender As Object, Method As String, Message As String, ex As Exception)
            ' String.Join writes a Nothing sender or exception as an empty field and oApp by its
            ' enum name. A line looks like "01.02.2024 10:00:00|Downloader||Run|text|".
            Dim strLine As String = String.Join("|", Now.ToString("dd.MM.yyyy HH:mm:ss"), oApp, Sender?.GetType.Name, Method, Message, ex?.Message)

            ' The folder comes from the shared Settings, so Settings.Create must have set
            ' SettingsPath before the first call.
            IO.File.AppendAllText(IO.Path.Combine(Settings.GetInstance.SettingsPath, "SperrstundIS.log"), strLine & vbNewLine)
        End Sub

    End Class

End Namespace
