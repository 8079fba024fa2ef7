Public Module Funktionen

    ''' <summary>
    ''' The SteamID64 of every account that has logged in to Steam on this PC, read from
    ''' config\loginusers.vdf in the Steam folder that the registry names; empty without Steam.
    ''' </summary>
    Public Function GetSteamIDs() As HashSet(Of Long)
        Dim ids As New HashSet(Of Long)
        Dim steamPath = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Valve\Steam", "SteamPath", Nothing)
        If steamPath Is Nothing Then Return ids
        Dim vdf As String = System.IO.Path.Combine(steamPath, "config", "loginusers.vdf")
        If Not System.IO.File.Exists(vdf) Then Return ids
        ' Each account is a block "<SteamID64>" { ... } inside "users".
        For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(System.IO.File.ReadAllText(vdf), """(\d+)""\s*\{")
            ids.Add(Long.Parse(m.Groups(1).Value))
        Next
        Return ids
    End Function

    ''' <summary>
    ''' The default profile, named after the Windows user, and the folders of
    ''' Documents\Arma 3 - Other Profiles, whose names hold spaces as %20.
    ''' </summary>
    Public Function GetArmaProfileNames() As List(Of String)
        Dim names As New List(Of String) From {Environment.UserName}
        Dim other As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Arma 3 - Other Profiles")
        If System.IO.Directory.Exists(other) Then
            For Each dir As String In System.IO.Directory.GetDirectories(other)
                names.Add(System.IO.Path.GetFileName(dir).Replace("%20", " "))
            Next
        End If
        Return names
    End Function

    ''' <summary>
    ''' The Arma 3 folder that the registry records, or "" when it is not installed.
    ''' </summary>
    Public Function GetArmaPath() As String
        For Each key As String In {"HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Bohemia Interactive\Arma 3", "HKEY_LOCAL_MACHINE\SOFTWARE\Bohemia Interactive\Arma 3"}
            Dim main = Microsoft.Win32.Registry.GetValue(key, "main", Nothing)
            If main IsNot Nothing Then Return main
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The names of the .rpt logs in %LOCALAPPDATA%\Arma 3; empty when the folder is missing.
    ''' </summary>
    Public Function getUserRptLogs() As List(Of String)
        Dim logs As New List(Of String)
        Dim dir As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Arma 3")
        If System.IO.Directory.Exists(dir) Then
            For Each file As String In System.IO.Directory.GetFiles(dir, "*.rpt")
                logs.Add(System.IO.Path.GetFileName(file))
            Next
        End If
        Return logs
    End Function

    ''' <summary>
    ''' The digest of a file in lower-case hex; algorithm is a name such as "md5".
    ''' </summary>
    Public Function Hash_Generator(ByVal algorithm As String, ByVal path As String) As String
        Using hash = System.Security.Cryptography.HashAlgorithm.Create(algorithm), stream = System.IO.File.OpenRead(path)
            Return PrintByteArray(hash.ComputeHash(stream))
        End Using
    End Function

    Public Function PrintByteArray(ByVal bytes As Byte()) As String
        Return BitConverter.ToString(bytes).Replace("-", "").ToLower()
    End Function

    ''' <summary>
    ''' A size in bytes as a readable number, in B, KB, MB, GB or TB (steps of 1024) and rounded
    ''' to two places, followed by its unit when showUnit is True.
    ''' </summary>
    Public Function GetFileSize(ByVal bytes As Double, ByVal showUnit As Boolean) As String
        Dim units() As String = {"B", "KB", "MB", "GB", "TB"}
        Dim unit As Integer = 0
        While bytes >= 1024 AndAlso unit < units.Length - 1
            bytes /= 1024
            unit += 1
        End While
        Return Math.Round(bytes, 2).ToString() & If(showUnit, " " & units(unit), "")
    End Function

    Public Function GetWindowsClientVersion() As String
        Return Environment.OSVersion.Version.ToString()
    End Function

End Module
