Imports System.IO
Imports Microsoft.Win32
Imports Xunit
Imports ELROREX.MelviLiaLauncher

' Under Mono the registry is emulated and MyDocuments and LocalApplicationData lie below $HOME, so
' these tests lay out what Steam and Arma 3 leave on a PC and remove it again. They share those
' places, so they stay in one class, whose tests xunit runs one after another.
Public Class FunktionenTests

    ''' <summary>
    ''' Creates a uniquely named folder under the temp path; each caller deletes it again in its
    ''' Finally block.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    <Fact>
    Public Sub GetSteamIDs_ReadsEveryAccountOfLoginUsers_AndIsEmptyWithoutSteam()
        Dim steam As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(steam, "config"))
        ' Two accounts in the nested block layout of loginusers.vdf; only quoted digits followed
        ' by an opening brace match, so the "users" block and the AccountName pairs are skipped.
        File.WriteAllText(Path.Combine(steam, "config", "loginusers.vdf"),
            """users""" & vbLf & "{" & vbLf &
            vbTab & """76561198000000001""" & vbLf & vbTab & "{" & vbLf & vbTab & vbTab & """AccountName""" & vbTab & """first""" & vbLf & vbTab & "}" & vbLf &
            vbTab & """76561198000000002""" & vbLf & vbTab & "{" & vbLf & vbTab & vbTab & """AccountName""" & vbTab & """second""" & vbLf & vbTab & "}" & vbLf & "}" & vbLf)
        Try
            Registry.SetValue("HKEY_CURRENT_USER\Software\Valve\Steam", "SteamPath", steam)
            ' HashSet order is unspecified, so the IDs are sorted before comparing.
            Assert.Equal({76561198000000001L, 76561198000000002L}, Funktionen.GetSteamIDs().OrderBy(Function(x) x))

            ' With the folder deleted but the registry value still set, GetSteamIDs returns
            ' through its File.Exists check.
            Directory.Delete(steam, True)
            Assert.Empty(Funktionen.GetSteamIDs())

            ' Without the key, Registry.GetValue gives Nothing and the first early return is
            ' taken.
            Registry.CurrentUser.DeleteSubKeyTree("Software\Valve\Steam")
            Assert.Empty(Funktionen.GetSteamIDs())
        Finally
            ' Passing False keeps cleanup from throwing when the key was already deleted above.
            Registry.CurrentUser.DeleteSubKeyTree("Software\Valve\Steam", False)
            If Directory.Exists(steam) Then Directory.Delete(steam, True)
        End Try
    End Sub

    <Fact>
    Public Sub GetArmaProfileNames_GivesTheUserAndTheOtherProfilesWithSpaces()
        Dim other As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Arma 3 - Other Profiles")
        ' Expects no Other Profiles folder beforehand; the user name is always the first entry.
        Assert.Equal({Environment.UserName}, Funktionen.GetArmaProfileNames())
        Directory.CreateDirectory(Path.Combine(other, "Max%20Mustermann"))
        Try
            Assert.Equal({Environment.UserName, "Max Mustermann"}, Funktionen.GetArmaProfileNames())
        Finally
            ' Removes the whole Other Profiles folder, restoring the state the first assert
            ' expected.
            Directory.Delete(other, True)
        End Try
    End Sub

    <Fact>
    Public Sub GetArmaPath_GivesTheRegisteredFolder_OrEmpty()
        ' Only the WOW6432Node key is set, which GetArmaPath tries before the plain key.
        Const key As String = "SOFTWARE\WOW6432Node\Bohemia Interactive\Arma 3"
        Try
            Registry.SetValue("HKEY_LOCAL_MACHINE\" & key, "main", "/games/Arma 3")
            Assert.Equal("/games/Arma 3", Funktionen.GetArmaPath())
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(key, False)
        End Try
        ' Once cleanup has removed the key, and if the plain key holds no main value, the fallback
        ' empty string is returned.
        Assert.Equal("", Funktionen.GetArmaPath())
    End Sub

    <Fact>
    Public Sub GetUserRptLogs_ListsTheRptNames_OrNothingWithoutArma()
        Dim logs As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Arma 3")
        ' Expects that the Arma 3 folder under LocalApplicationData does not exist yet; the
        ' Finally block restores that state.
        Assert.Empty(Funktionen.getUserRptLogs())
        Directory.CreateDirectory(logs)
        Try
            File.WriteAllText(Path.Combine(logs, "arma3_x64_2026-12-01.rpt"), "log")
            ' A non-.rpt file that the *.rpt filter must leave out.
            File.WriteAllText(Path.Combine(logs, "notes.txt"), "not a log")
            Assert.Equal({"arma3_x64_2026-12-01.rpt"}, Funktionen.getUserRptLogs())
        Finally
            Directory.Delete(logs, True)
        End Try
    End Sub

    <Fact>
    Public Sub Hash_Generator_GivesTheMd5AsLowerCaseHex()
        Dim dir As String = NewFolder()
        Try
            File.WriteAllText(Path.Combine(dir, "mission.pbo"), "abc")
            ' WriteAllText writes UTF-8 without a byte order mark, so the file holds exactly three
            ' bytes and the digest depends on nothing else.
            Assert.Equal("900150983cd24fb0d6963f7d28e17f72", Funktionen.Hash_Generator("md5", Path.Combine(dir, "mission.pbo")))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub GetFileSize_StepsBy1024_AndAddsTheUnitWhenAsked()
        Assert.Equal("512 B", Funktionen.GetFileSize(512, True))
        ' 1536 divided once by 1024 gives 1.5; the expected string also uses ToString, so the
        ' decimal separator follows the current culture, as GetFileSize's output does.
        Assert.Equal((1.5).ToString() & " KB", Funktionen.GetFileSize(1536, True))
        ' The 3L keeps the product 3221225472 from overflowing Integer; it divides exactly three
        ' times to 3, which rounds to "3" with no decimals.
        Assert.Equal("3 GB", Funktionen.GetFileSize(3L * 1024 * 1024 * 1024, True))
        ' The same value without the unit and without a trailing space.
        Assert.Equal((1.5).ToString(), Funktionen.GetFileSize(1536, False))
    End Sub

End Class
