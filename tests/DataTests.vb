Imports System.IO
Imports Xunit
Imports ELROREX.MelviLiaLauncher

Public Class DataTests

    <Fact>
    Public Sub Settings_SurviveTheRoundTripOfMelviLiaSettingsJson()
        ' Every property gets a non-default value, so a property that the serializer dropped would
        ' fail one of the asserts below.
        Dim saved As New Settings With {.SteamID = 76561198000000001L, .HugePages = True, .NoPause = True, .Window = True, .StayOpen = True,
                                        .ProfileName = "Max Mustermann", .OtherOptions = "-showScriptErrors", .ActivatedMods = New List(Of String) From {"@MelviLia", "@Maps"}}
        ' The round trip runs in memory through JSONSerializer, with no file written.
        Dim loaded As Settings = JSONSerializer(Of Settings).DeSerialize(JSONSerializer(Of Settings).Serialize(saved))
        Assert.Equal(saved.SteamID, loaded.SteamID)
        Assert.True(loaded.HugePages AndAlso loaded.NoPause AndAlso loaded.Window AndAlso loaded.StayOpen)
        Assert.Equal("Max Mustermann", loaded.ProfileName)
        Assert.Equal("-showScriptErrors", loaded.OtherOptions)
        ' Assert.Equal compares sequences element by element, so the order of the mods must
        ' survive as well.
        Assert.Equal({"@MelviLia", "@Maps"}, loaded.ActivatedMods)
        ' LoadSettings falls back to a New Settings, on which CheckUpdates and LaunchArma use the mods.
        Assert.Empty(New Settings().ActivatedMods)
    End Sub

    <Fact>
    Public Sub UpdateData_ReadsTheListThatDataPhpSends()
        ' A v_size of 3000000000 exceeds Integer.MaxValue and parses only because
        ' UpdateFile.v_size is a Long; the hash equals the one the Hash_Generator test expects for
        ' its file.
        Dim data As UpdateData = JSONSerializer(Of UpdateData).DeSerialize(
            "{""v_version"":""1.1.0"",""v_files"":[{""v_filename"":""@MelviLia/addons/melvilia_core.pbo"",""v_hash"":""900150983cd24fb0d6963f7d28e17f72"",""v_size"":3000000000}]}")
        Assert.Equal("1.1.0", data.v_version)
        Dim file As UpdateFile = Assert.Single(data.v_files)
        Assert.Equal("@MelviLia/addons/melvilia_core.pbo", file.v_filename)
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", file.v_hash)
        Assert.Equal(3000000000L, file.v_size)
    End Sub

    <Fact>
    Public Sub DownloadFile_PutsModsIntoTheAddonsFolder_AndMissionsIntoTheCache()
        Dim modFile As New DownloadFile With {.File = New UpdateFile With {.v_filename = "@MelviLia/addons/melvilia_core.pbo"}, .IsMod = True}
        ' The file name keeps its forward slashes; Path.Combine only inserts separators between
        ' the parts.
        Assert.Equal(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Arma 3", "MelviLia-Addons", "@MelviLia/addons/melvilia_core.pbo"), modFile.GetDestinationPath())
        ' DownloadURL is plain concatenation, so any separator between base and file name must
        ' come from the resource value.
        Assert.Equal(ELROREX.MelviLiaLauncher.My.Resources.ModsURL & "@MelviLia/addons/melvilia_core.pbo", modFile.DownloadURL)

        Dim mission As New DownloadFile With {.File = New UpdateFile With {.v_filename = "MelviLia.Altis.pbo"}, .IsMod = False}
        Assert.Equal(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Arma 3", "MPMissionsCache", "MelviLia.Altis.pbo"), mission.GetDestinationPath())
        Assert.Equal(ELROREX.MelviLiaLauncher.My.Resources.MissionFileURL & "MelviLia.Altis.pbo", mission.DownloadURL)
    End Sub

    <Fact>
    Public Sub TrayIcon_LoadsFromTheAssembly()
        ' The launcher builds its tray icon in a field initializer; without it the window can't start.
        Using icon As System.Drawing.Icon = ELROREX.MelviLiaLauncher.My.Resources.MelviLia_Icon
            ' Reading the resource throws if it can't be loaded, so reaching this assert is most
            ' of the check; the width pins the icon at 16 pixels.
            Assert.Equal(16, icon.Width)
        End Using
    End Sub

End Class
