Imports System.IO
Imports System.Net

Public Class debug

    Private Sub CMD_close_Click(sender As Object, e As RoutedEventArgs) Handles CMD_close.Click
        Me.Visibility = Visibility.Collapsed
    End Sub

    Private Sub debug_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized

        ' These settings apply to the whole process and are made before any upload, so the
        ' operating system picks the TLS protocol.
        ServicePointManager.Expect100Continue = True
        ServicePointManager.SecurityProtocol = SecurityProtocolType.SystemDefault

        Dim ids = Funktionen.GetSteamIDs()
        ' Hashes Application.steamIDs joined with ">>"; only the first 17 characters of the
        ' printed hash are shown.
        Dim md5 = Funktionen.PrintByteArray(System.Security.Cryptography.MD5.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(String.Join(">>", Application.steamIDs))))

        TEXT_steamids.Text = String.Join(vbNewLine, ids) & vbNewLine & md5.Substring(0, 17)

        CMB_RptSelect.ItemsSource = Funktionen.getUserRptLogs()
    End Sub

    Private Sub rptUpload_Click() Handles rptUpload.Click
        Try
            ' Builds the file path from the Arma 3 folder under local application data and the
            ' name chosen in CMB_RptSelect.
            My.Computer.Network.UploadFile(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Arma 3", CMB_RptSelect.Text), "https://acp.example/uploadLog.php?pname=" & Launcher.debugSteamId)
            MessageBox.Show("Der Log wurde erfolgreich hochgeladen!", "Erfolgreich")
        Catch ex As Exception
            MessageBox.Show("Der Log konnte nicht hochgeladen werden." & vbNewLine & ex.Message, "Fehler")
        End Try
    End Sub
End Class
