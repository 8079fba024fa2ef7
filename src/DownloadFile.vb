''' <summary>
''' A file of an update list that is to be checked or downloaded: a mod goes to
''' Documents\Arma 3\MelviLia-Addons, a mission file to %LOCALAPPDATA%\Arma 3\MPMissionsCache.
''' </summary>
Public Class DownloadFile

    Private _File As UpdateFile
    Property File() As UpdateFile
        Get
            Return _File
        End Get
        Set(value As UpdateFile)
            _File = value
        End Set
    End Property

    Private _IsMod As Boolean
    Property IsMod() As Boolean
        Get
            Return _IsMod
        End Get
        Set(value As Boolean)
            _IsMod = value
        End Set
    End Property

    Public Function GetDestinationPath() As String
        If IsMod Then
            Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Arma 3", "MelviLia-Addons", File.v_filename)
        End If
        Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Arma 3", "MPMissionsCache", File.v_filename)
    End Function

    ReadOnly Property DownloadURL() As String
        Get
            Return If(IsMod, My.Resources.ModsURL, My.Resources.MissionFileURL) & File.v_filename
        End Get
    End Property

End Class
