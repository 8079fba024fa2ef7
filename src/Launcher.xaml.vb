Imports System.Net
Imports System.Threading
Imports System.IO
Imports System
Imports System.Net.Mail
Imports System.Net.NetworkInformation
Imports System.Reflection
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media


Partial Public Class Launcher
    ''' <summary>
    ''' Time of the last server confirmation of the bonus; Date.MinValue means none yet, which keeps
    ''' BonusOK false until CheckBonus succeeds.
    ''' </summary>
    Private BonusDate As Date = Date.MinValue

    Private ReadOnly Property BonusOK As Boolean
        Get
            ' True while the last confirmation is under 50 minutes away in either direction;
            ' Math.Abs also accepts a stored time that lies ahead of the clock. Example: confirmed
            ' at 10:00 gives True at 10:49 and False from 10:50 on.
            Return Math.Abs((Now - BonusDate).TotalMinutes) < 50
        End Get
    End Property

    ''' <summary>
    ''' Polls the bonus endpoint and blocks whichever thread calls it. triesLeft counts 6 down to 0
    ''' inclusive, so there are at most seven requests with a 5-second pause after each failure,
    ''' about 35 seconds of sleeping in the worst case. It returns at once when the bonus is still
    ''' valid.
    ''' </summary>
    Public Sub CheckBonus()
        Dim triesLeft As Integer = 6
        While Not BonusOK AndAlso triesLeft >= 0
            Dim response As String = ""
            ' The selected ID as text, with three zeros appended before it is put into the request
            ' URL.
            Dim sid As String = Settings.SteamID.ToString()
            Try
                sid += "000"
            Catch ex As Exception
            End Try
            Try
                ' The URL template's placeholders become the selected ID, every known ID joined by
                ' commas, and the client version. Any request error is swallowed, so response
                ' stays empty and counts as a failed try.
                response = Client.DownloadString(My.Resources.BonusURL.Replace("@steam", sid).Replace("@ids", String.Join(",", Application.steamIDs)).Replace("@ver", GetWindowsClientVersion()))
            Catch ex As Exception
            End Try
            ' Only a reply ending in "True" counts. It stamps BonusDate, which makes BonusOK true
            ' for the next 50 minutes.
            If response.EndsWith("True") Then
                BonusDate = Date.Now
            End If
            ' Leaves before the 5-second sleep when the confirmation just arrived.
            If BonusOK Then
                Exit While
            End If
            triesLeft -= 1
            Thread.Sleep(5000)
        End While
    End Sub

    ''' <summary>
    ''' Runs once when the window initializes. LoadSettings must run before Settings is read, and
    ''' the Steam ID and profile combos are filled only after it. The update thread starts last, so
    ''' its first check sees the loaded settings.
    ''' </summary>
    Private Sub MainWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        Try
            ServicePointManager.Expect100Continue = True
            ' Lets the operating system pick the TLS version for WebClient and the other
            ' ServicePointManager-based requests.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.SystemDefault
            Dispatcher.Invoke(Sub() LBL_version.Text = "v" + My.Resources.Version)
            ' The tray menu is built here because NI is created with an empty ContextMenu. The
            ' empty disabled item acts as a divider. The quit entry saves, hides the icon so it
            ' does not linger in the tray, then ends the process.
            NI.ContextMenu.MenuItems.Add(New System.Windows.Forms.MenuItem("Launcher öffnen", Sub() BringIntoView()))
            NI.ContextMenu.MenuItems.Add(New System.Windows.Forms.MenuItem("Farmrouten-Manager", Sub() FR.Show()) With {.Enabled = False})
            NI.ContextMenu.MenuItems.Add(New System.Windows.Forms.MenuItem("Debug", Sub() debug.Show()) With {.Enabled = True})
            NI.ContextMenu.MenuItems.Add(New System.Windows.Forms.MenuItem() With {.Enabled = False})
            NI.ContextMenu.MenuItems.Add(New System.Windows.Forms.MenuItem("MelviLia-Tools beenden", Sub()
                                                                                                  SaveSettings()
                                                                                                  NI.Visible = False
                                                                                                  End
                                                                                              End Sub))
            NI.Visible = True
            ' This is the same HashSet object as Application.steamIDs, so adding the saved ID here
            ' also puts it into the @ids list that CheckBonus sends.
            Dim steamIDs As HashSet(Of Long) = Application.steamIDs
            LoadSettings()
            If Settings.SteamID <> 0 Then
                steamIDs.Add(Settings.SteamID)
            End If
            Try
                ' The combo box is shown only when there is more than one ID to choose from;
                ' otherwise the plain label shows the single ID.
                CMB_Steam.Visibility = If(steamIDs.Count > 1, Visibility.Visible, Visibility.Collapsed)
                LBL_Steam.Visibility = If(steamIDs.Count > 1, Visibility.Collapsed, Visibility.Visible)
                CMB_Steam.ItemsSource = steamIDs
                If CMB_Steam.Items.Contains(Settings.SteamID) Then
                    CMB_Steam.SelectedItem = Settings.SteamID
                Else
                    CMB_Steam.SelectedIndex = 0
                End If
                LBL_Steam.Text = steamIDs(0)
                ' Because a nonzero saved ID was just added to the set, the fallback to the first
                ' entry is used only when the saved ID is 0. Any failure in this block only shows
                ' the message and startup continues.
                Settings.SteamID = If(steamIDs.Contains(Settings.SteamID), Settings.SteamID, steamIDs(0))
            Catch ex As Exception
                MsgBox("Fehler beim Setzen der Steam-ID-Liste.")
            End Try
            ' If the saved profile name is no longer among the profiles found, the first profile
            ' is preselected instead.
            CMB_Profiles.ItemsSource = GetArmaProfileNames()
            If CMB_Profiles.Items.Contains(Settings.ProfileName) Then
                CMB_Profiles.SelectedItem = Settings.ProfileName
            Else
                CMB_Profiles.SelectedIndex = 0
            End If
            ' Starts the endless loop that calls CheckUpdates every two minutes.
            T_Update.Start()
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' One shared WebClient serves the logo, the manifests, the bonus requests and the file
    ''' downloads. Its progress and completion events drive the download chain.
    ''' </summary>
    Private WithEvents Client As New WebClient
    Public Sub UpdateThread()
        While True
            CheckUpdates()
            ' 120000 ms is two minutes. CheckUpdates returns once the first async download starts,
            ' so a later tick can arrive mid-download and only set ReDoUpdateCheck.
            Thread.Sleep(120000)
        End While
    End Sub

    ''' <summary>
    ''' Index into FilesToDo of the file being downloaded. It also names its temp file.
    ''' </summary>
    Private CurrentFile As Integer = 0
    ''' <summary>
    ''' Sum of the manifest sizes of all queued files, used as the progress bar maximum.
    ''' </summary>
    Private TotalBytes As Long = 0
    ''' <summary>
    ''' Bytes of already finished files. Progress events add the current file's received bytes to
    ''' it.
    ''' </summary>
    Private LoadedBytes As Long = 0
    ''' <summary>
    ''' Total size reported by the latest progress event. The completion handler adds it to
    ''' LoadedBytes.
    ''' </summary>
    Private LastFileBytes As Long = 0
    Private ReadOnly FilesToDo As New List(Of DownloadFile)
    Private MissionFileData As UpdateData, ModData As UpdateData
    ''' <summary>
    ''' Set when a check is requested while a cycle is running. NextFile runs the check again once
    ''' the cycle ends.
    ''' </summary>
    Private ReDoUpdateCheck As Boolean = False
    ''' <summary>
    ''' True only for the first check and after a mod selection change. Otherwise periodic checks
    ''' skip the mod files.
    ''' </summary>
    Private CheckMods As Boolean = True
    ''' <summary>
    ''' Test-and-set of isDownloading under the FilesToDo lock lets only one check or download cycle
    ''' run at a time. Later callers just flag ReDoUpdateCheck. The method fetches the logo and both
    ''' manifests, may self-update, queues every outdated file, and hands over to NextFile.
    ''' </summary>
    Public Sub CheckUpdates()
        SyncLock FilesToDo
            If isDownloading Then
                ReDoUpdateCheck = True
                Exit Sub
            End If
            ReDoUpdateCheck = False
            isDownloading = True
        End SyncLock
        Try
            RefreshTitle()
            Dim img() As Byte = Client.DownloadData(My.Resources.ImageURL)
            Dim ms As New MemoryStream(img)
            Dispatcher.Invoke(Sub()
                                  Dim src As New BitmapImage
                                  src.BeginInit()
                                  src.StreamSource = ms
                                  src.EndInit()
                                  ' Freezing makes the finished bitmap immutable. A failed logo
                                  ' download falls back to the backup image URI.
                                  src.Freeze()
                                  Me.IMG_logo.Source = src
                              End Sub)
        Catch ex As Exception
            Dispatcher.Invoke(Sub() IMG_logo.Source = New BitmapImage(New Uri(My.Resources.BackupImageURL)))
        End Try
        Try
            Dispatcher.Invoke(Sub() pb_progress.IsIndeterminate = True)
            MissionFileData = JSONSerializer(Of UpdateData).DeSerialize(Client.DownloadString(My.Resources.MissionFileURL + "data.php"))
            ModData = JSONSerializer(Of UpdateData).DeSerialize(Client.DownloadString(My.Resources.ModsURL + "data.php"))
            Dim ExecFilePath As String = Assembly.GetExecutingAssembly().Location
            ' The .old copy beside the executable is what a previous self-update left behind. It
            ' is deleted on each check.
            Dim TempFilePath As String = Path.Combine(Path.GetDirectoryName(ExecFilePath), Path.GetFileNameWithoutExtension(ExecFilePath) + ".old")
            If File.Exists(TempFilePath) Then
                My.Computer.FileSystem.DeleteFile(TempFilePath)
            End If
            If MissionFileData.v_version > My.Resources.Version Then
                ' The running executable is renamed, not deleted, so the new build can be
                ' downloaded under the original path. It is then started while this process ends.
                My.Computer.FileSystem.RenameFile(ExecFilePath, Path.GetFileName(TempFilePath))
                My.Computer.Network.DownloadFile(My.Resources.UpdateDownloadURL, ExecFilePath)
                MsgBox("Ein Launcher-Update wurde heruntergeladen und wird nach Klick auf OK angewendet.")
                Process.Start(ExecFilePath)
                End
            End If
            Dim filesToCheck As New List(Of DownloadFile)
            If MissionFileData.v_files IsNot Nothing Then
                For Each i As UpdateFile In MissionFileData.v_files
                    filesToCheck.Add(New DownloadFile With {.File = i, .IsMod = False})
                Next
            End If
            If CheckMods AndAlso ModData.v_files IsNot Nothing Then
                For Each i As UpdateFile In ModData.v_files
                    ' A mod's name is the first path segment of v_filename, for example
                    ' "@modA/addons/a.pbo" gives "@modA". Only files of activated mods are queued
                    ' for checking.
                    Dim act As Boolean = Settings.ActivatedMods.Contains(i.v_filename.Split("/"c).First)
                    If act Then
                        filesToCheck.Add(New DownloadFile With {.File = i, .IsMod = True})
                    End If
                    ' Each mod in the manifest is added to ModList once, with its checkbox taken
                    ' from the saved activation list.
                    If ModList.LongCount(Function(x) x.Name = i.v_filename.Split("/"c).First) = 0 Then
                        ModList.Add(New ArmaMod With {.Name = i.v_filename.Split("/"c).First, .IsChecked = act})
                    End If
                Next
                CheckMods = False
            End If
            Dispatcher.Invoke(Sub() IC_mods.ItemsSource = ModList)
            ' Rebuilding the list from ModList drops saved mod names that no longer appear in the
            ' manifest.
            Settings.ActivatedMods = ModList.FindAll(Function(x) x.IsChecked).Select(Function(x) x.Name).ToList
            For Each i As DownloadFile In filesToCheck
                Dim NeedsDownload As Boolean = False
                Try
                    ' Mission files are compared by MD5 hash and mod files only by byte length. A
                    ' missing file, or any error while checking, queues a download.
                    If File.Exists(i.GetDestinationPath) Then
                        If Not i.IsMod AndAlso Hash_Generator("md5", i.GetDestinationPath) <> i.File.v_hash Then
                            NeedsDownload = True
                        ElseIf i.IsMod AndAlso New FileInfo(i.GetDestinationPath).Length <> i.File.v_size Then
                            NeedsDownload = True
                        End If
                    Else
                        NeedsDownload = True
                    End If
                Catch
                    NeedsDownload = True
                End Try
                If NeedsDownload Then
                    Dim Dir As String = System.IO.Path.GetDirectoryName(i.GetDestinationPath)
                    ' The target folder is created now, so the later move out of the temp file has
                    ' somewhere to go.
                    If Not My.Computer.FileSystem.DirectoryExists(Dir) Then My.Computer.FileSystem.CreateDirectory(Dir)
                    FilesToDo.Add(i)
                    TotalBytes += i.File.v_size
                End If
            Next
            Dispatcher.Invoke(Sub() pb_progress.IsIndeterminate = False)
            ' NextFile starts the download chain. An exception anywhere above clears isDownloading
            ' so that later checks can still run.
            NextFile()
        Catch ex As Exception
            isDownloading = False
            MsgBox("Leider gab es ein Problem dabei, den Update-Server zu erreichen. Er ist wahrscheinlich offline. Du kannst trotzdem probieren, den Launcher zu benutzen.")
        End Try
    End Sub
    ''' <summary>
    ''' Threads that verify and move finished temp files. All of them are joined before a cycle is
    ''' declared done.
    ''' </summary>
    Private MoveThreads As New List(Of Thread)
    ''' <summary>
    ''' Runs once after CheckUpdates and again after each completed download. While files remain it
    ''' starts the next async download. When CurrentFile equals the queue length (immediately if
    ''' nothing was queued), it waits for the move threads, launches the game if a start button was
    ''' pressed meanwhile, resets the counters, and may run a pending check.
    ''' </summary>
    Public Sub NextFile()
        Try
            Dispatcher.Invoke(Sub()
                                  pb_progress.Maximum = TotalBytes
                                  pb_progress.Value = LoadedBytes
                              End Sub)
            If FilesToDo.Count = CurrentFile Then
                For Each i As Thread In MoveThreads
                    i.Join()
                Next
                MoveThreads.Clear()
                Dispatcher.Invoke(Sub()
                                      pb_progress.Maximum = 1
                                      pb_progress.Value = 0
                                  End Sub)
                ' start is set by a start button pressed during a download. startTanoa chooses the
                ' second launch variant.
                If start Then
                    Dim t As New Thread(AddressOf LaunchArma)
                    If startTanoa Then t = New Thread(AddressOf LaunchArmaTanoa)
                    t.Start()
                End If
                FilesToDo.Clear()
                CurrentFile = 0
                TotalBytes = 0
                LoadedBytes = 0
                ' isDownloading is cleared before RefreshTitle, so the header switches to the
                ' bonus state instead of reading FilesToDo.
                isDownloading = False
                CheckBonus()
                RefreshTitle()
                ' The repeated check runs on this same thread, which may be the WebClient's
                ' completion callback.
                If ReDoUpdateCheck Then CheckUpdates()
            Else
                RefreshTitle()
                If Not FilesToDo(CurrentFile).IsMod Then ShowNotification("Es wird ein Update heruntergeladen ...")
                If System.IO.File.Exists(FilesToDo(CurrentFile).GetDestinationPath) Then
                    ' The old file is removed before its replacement is fetched.
                    System.IO.File.Delete(FilesToDo(CurrentFile).GetDestinationPath)
                End If
                ' Each file downloads to a temp name built from its index, so move threads never
                ' share one. Index 2 gives lyltmp2.tmp in the game folder under My Documents.
                Client.DownloadFileAsync(New Uri(FilesToDo(CurrentFile).DownloadURL), System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Arma 3", "lyltmp" & CurrentFile & ".tmp"))
            End If
        Catch ex As Exception
            MsgBox("Es ist ein Fehler aufgetreten. Bitte probiere es zu einem späteren Zeitpunkt noch einmal." & vbNewLine & vbNewLine & ex.Message & vbNewLine & ex.StackTrace)
        End Try
    End Sub

    Private Settings As Settings
    Private ReadOnly ModList As New List(Of ArmaMod)
    Private ReadOnly T_Update As New Thread(AddressOf UpdateThread)
    Private ReadOnly FR As New Farmrouten
    Private ReadOnly debug As New debug
    ''' <summary>
    ''' Copies the checkbox, combo and text values into Settings and writes them as JSON. Any error,
    ''' such as no selected profile, only shows a message.
    ''' </summary>
    Public Sub SaveSettings()
        Try
            With Settings
                .HugePages = CB_hugepages.IsChecked
                .NoPause = CB_pause.IsChecked
                .Window = CB_window.IsChecked
                .ProfileName = CMB_Profiles.SelectedItem.ToString
                .OtherOptions = TXT_otheroptions.Text
                .StayOpen = CB_checkupdates.IsChecked
            End With
            File.WriteAllText(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Arma 3", "MelviLiaSettings.json"), JSONSerializer(Of Settings).Serialize(Settings))
        Catch ex As Exception
            MsgBox("Fehler beim Speichern der Einstellungen" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace)
        End Try
    End Sub

    Public Sub LoadSettings()
        Try
            ' A missing or unreadable settings file falls back to default Settings. The profile
            ' and Steam ID are applied by the caller, not here.
            Settings = JSONSerializer(Of Settings).DeSerialize(File.ReadAllText(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Arma 3", "MelviLiaSettings.json")))
        Catch ex As Exception
            Settings = New Settings
        End Try
        With Settings
            CB_window.IsChecked = .Window
            CB_pause.IsChecked = .NoPause
            CB_hugepages.IsChecked = .HugePages
            TXT_otheroptions.Text = .OtherOptions
            CB_checkupdates.IsChecked = .StayOpen
        End With
    End Sub

    ''' <summary>
    ''' Tray icon with an empty menu that the Initialized handler fills.
    ''' </summary>
    Private WithEvents NI As New System.Windows.Forms.NotifyIcon() With {.Text = "MelviLia-Tools", .Icon = My.Resources.MelviLia_Icon, .ContextMenu = New System.Windows.Forms.ContextMenu()}
    Private isDownloading As Boolean = False
    Private start As Boolean = False
    Private startTanoa As Boolean = False
    Friend Shared debugSteamId As String
    Public Sub ShowNotification(Content As String, Optional ByVal Title As String = "MelviLia-Lancher", Optional ByVal icon As System.Windows.Forms.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info)
        ' The balloon is requested for 10000 ms, which is 10 seconds.
        NI.ShowBalloonTip(10000, Title, Content, icon)
    End Sub

    ''' <summary>
    ''' Picks one of three header texts. It shows a checking message while downloading with nothing
    ''' queued, "loaded of total - file name" during a download, and the bonus result when idle. The
    ''' header is orange while downloading and red-backed whenever the bonus is not valid.
    ''' </summary>
    Public Sub RefreshTitle()
        Dim Label As String = "BrareNex-Launcher"
        If isDownloading AndAlso FilesToDo.Count = 0 Then
            Label = "Es wird auf Updates geprüft ..."
        ElseIf isDownloading Then
            ' The progress values are read on the dispatcher because they belong to the UI. Only
            ' the last path segment of the file name is shown.
            Dispatcher.Invoke(Sub() Label = GetFileSize(pb_progress.Value, True) & " von " & GetFileSize(pb_progress.Maximum, True) & " - " & FilesToDo(CurrentFile).File.v_filename.Split("/"c).Last)
        Else
            Label = "BrareNex-Launcher - " & If(BonusOK, "Bonus aktiviert.", "Fehler beim aktivieren des Bonus!")
        End If
        Dispatcher.Invoke(Sub()
                              LBL_header.Content = Label
                              LBL_header.Foreground = New SolidColorBrush(If(isDownloading, System.Windows.Media.Color.FromRgb(&HF7, &H93, &H1E), System.Windows.Media.Colors.White))
                              LBL_header.Background = New SolidColorBrush(If(Not BonusOK, System.Windows.Media.Colors.Red, New System.Windows.Media.Color()))
                          End Sub)
    End Sub

    ''' <summary>
    ''' Shrinks the window, saves settings and flags a start. During a download NextFile launches
    ''' the game when the queue is finished; otherwise it starts at once on its own thread.
    ''' </summary>
    Private Sub CMD_start_Click(sender As Object, e As RoutedEventArgs) Handles CMD_start.Click
        AnimateToHeight(398)
        SaveSettings()
        start = True
        startTanoa = False
        If Not isDownloading Then
            Dim t As New Thread(AddressOf LaunchArma)
            t.Start()
        End If
    End Sub

    Private Sub CMD_start_Tanoa_Click(sender As Object, e As RoutedEventArgs) Handles CMD_start_Tanoa.Click
        AnimateToHeight(398)
        SaveSettings()
        start = True
        startTanoa = True
        If Not isDownloading Then
            Dim t As New Thread(AddressOf LaunchArmaTanoa)
            t.Start()
        End If
    End Sub

    ''' <summary>
    ''' Switching SizeToContent to Manual lets Height be animated. The animation runs from the
    ''' current height to the target over one second, accelerating during the first quarter.
    ''' </summary>
    Public Sub AnimateToHeight(height As Integer)
        Dispatcher.Invoke(Sub()
                              Me.SizeToContent = Windows.SizeToContent.Manual
                              Dim da As New DoubleAnimation()
                              da.From = Me.Height
                              da.To = height
                              da.AccelerationRatio = 0.25
                              da.Duration = New Duration(TimeSpan.FromSeconds(1))
                              Me.BeginAnimation(System.Windows.FrameworkElement.HeightProperty, da)
                          End Sub)
    End Sub

    ''' <summary>
    ''' Builds the game command line from hardware and settings, then starts the game launcher and
    ''' blocks this thread until it exits. Afterwards it either keeps the app open or ends it,
    ''' depending on StayOpen.
    ''' </summary>
    Private Sub LaunchArma()
        Try
            start = False
            CheckBonus()
            RefreshTitle()
            Dim ArmaFolder As String = GetArmaPath()
            ' Bytes divided twice by 1024 give MiB. Example: 16 GiB gives 16384, so -win64 and
            ' -maxMem=11469, since 16384 × 0.7 = 11468.8 rounds up. At 4096 MiB or less, -win32 is
            ' used with no memory cap.
            Dim TotalRAM As ULong = My.Computer.Info.TotalPhysicalMemory / 1024 / 1024
            Dim cpuCount As Integer = Environment.ProcessorCount
            Dim ParameterList As New List(Of String) From {"-noLauncher", "-useBE", "-connect=altis.gameserver.example", "-port=2302", "-beservice", "-noSplash", "-world=empty", "-skipIntro", "-cpuCount=" & cpuCount}
            If TotalRAM <= 4096 Then
                ParameterList.Add("-win32")
            Else
                ParameterList.Add("-win64")
                ParameterList.Add("-maxMem=" & Math.Round(TotalRAM * 0.7, 0))
            End If
            ' Extra threads depend on the core count: up to 2 cores give 0, 3 or 4 cores give 3,
            ' more give 7.
            If cpuCount <= 2 Then
                ParameterList.Add("-exThreads=0")
            ElseIf cpuCount <= 4 Then
                ParameterList.Add("-exThreads=3")
            Else
                ParameterList.Add("-exThreads=7")
            End If
            If Settings.NoPause Then
                ParameterList.Add("-noPause")
            End If
            If Settings.Window Then
                ParameterList.Add("-window")
            End If
            If Settings.HugePages Then
                ParameterList.Add("-hugepages")
            End If
            If Settings.ActivatedMods.Count > 0 Then
                ' Every activated mod's full folder path is joined with ";" and the whole argument
                ' is quoted, so paths with spaces stay one argument.
                ParameterList.Add("""-mod=" & String.Join(";", Settings.ActivatedMods.Select(Function(x) System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Arma 3", "MelviLia-Addons", x))) & """")
            Else
                ParameterList.Add("-mod=")
            End If
            ' Spaces in the profile name become %20 so the name reaches the game as a single
            ' token.
            ParameterList.Add("""-Name=" & Settings.ProfileName.Replace(" ", "%20") & """")
            ' Free-form user options are appended unchanged at the end.
            ParameterList.Add(Settings.OtherOptions)
            Dispatcher.Invoke(Sub()
                                  pb_progress.IsIndeterminate = True
                                  LBL_header.Content = "Starte Arma 3 ..."
                              End Sub)
            If ArmaFolder = "" OrElse Not System.IO.File.Exists(System.IO.Path.Combine(ArmaFolder, "arma3launcher.exe")) Then
                MsgBox("Leider wurde der Arma-Pfad nicht (korrekt) automatisch erkannt.")
            Else
                Dim ArmaStart As System.Diagnostics.Process = System.Diagnostics.Process.Start(System.IO.Path.Combine(ArmaFolder, "arma3launcher.exe"), String.Join(" ", ParameterList))
                ' Waits 30 seconds before waiting for the launcher process to exit.
                Thread.Sleep(30000)
                ArmaStart.WaitForExit()
            End If
        Catch ex As Exception
            MsgBox("Fehler beim Start von Arma:" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace)
        End Try
        Dispatcher.Invoke(Sub()
                              pb_progress.Maximum = 1
                              pb_progress.IsIndeterminate = False
                              pb_progress.Value = 0
                          End Sub)
        If Settings.StayOpen Then
            AnimateToHeight(398)
        Else
            NI.Visible = False
            End
        End If
        RefreshTitle()
    End Sub

    ''' <summary>
    ''' Same steps as LaunchArma, differing only in the server host in -connect. Changes to one
    ''' routine need the same change in the other.
    ''' </summary>
    Private Sub LaunchArmaTanoa()
        Try
            start = False
            CheckBonus()
            RefreshTitle()
            Dim ArmaFolder As String = GetArmaPath()
            Dim TotalRAM As ULong = My.Computer.Info.TotalPhysicalMemory / 1024 / 1024
            Dim cpuCount As Integer = Environment.ProcessorCount
            Dim ParameterList As New List(Of String) From {"-noLauncher", "-useBE", "-connect=tanoa.gameserver.example", "-port=2302", "-beservice", "-noSplash", "-world=empty", "-skipIntro", "-cpuCount=" & cpuCount}
            If TotalRAM <= 4096 Then
                ParameterList.Add("-win32")
            Else
                ParameterList.Add("-win64")
                ParameterList.Add("-maxMem=" & Math.Round(TotalRAM * 0.7, 0))
            End If
            If cpuCount <= 2 Then
                ParameterList.Add("-exThreads=0")
            ElseIf cpuCount <= 4 Then
                ParameterList.Add("-exThreads=3")
            Else
                ParameterList.Add("-exThreads=7")
            End If
            If Settings.NoPause Then
                ParameterList.Add("-noPause")
            End If
            If Settings.Window Then
                ParameterList.Add("-window")
            End If
            If Settings.HugePages Then
                ParameterList.Add("-hugepages")
            End If
            If Settings.ActivatedMods.Count > 0 Then
                ParameterList.Add("""-mod=" & String.Join(";", Settings.ActivatedMods.Select(Function(x) System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Arma 3", "MelviLia-Addons", x))) & """")
            Else
                ParameterList.Add("-mod=")
            End If
            ParameterList.Add("""-Name=" & Settings.ProfileName.Replace(" ", "%20") & """")
            ParameterList.Add(Settings.OtherOptions)
            Dispatcher.Invoke(Sub()
                                  pb_progress.IsIndeterminate = True
                                  LBL_header.Content = "Starte Arma 3 ..."
                              End Sub)
            If ArmaFolder = "" OrElse Not System.IO.File.Exists(System.IO.Path.Combine(ArmaFolder, "arma3launcher.exe")) Then
                MsgBox("Leider wurde der Arma-Pfad nicht (korrekt) automatisch erkannt.")
            Else
                Dim ArmaStart As System.Diagnostics.Process = System.Diagnostics.Process.Start(System.IO.Path.Combine(ArmaFolder, "arma3launcher.exe"), String.Join(" ", ParameterList))
                Thread.Sleep(30000)
                ArmaStart.WaitForExit()
            End If
        Catch ex As Exception
            MsgBox("Fehler beim Start von Arma:" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace)
        End Try
        Dispatcher.Invoke(Sub()
                              pb_progress.Maximum = 1
                              pb_progress.IsIndeterminate = False
                              pb_progress.Value = 0
                          End Sub)
        If Settings.StayOpen Then
            AnimateToHeight(398)
        Else
            NI.Visible = False
            End
        End If
        RefreshTitle()
    End Sub


    Private Sub Client_DownloadProgressChanged(sender As Object, e As Net.DownloadProgressChangedEventArgs) Handles Client.DownloadProgressChanged
        Dispatcher.Invoke(Sub()
                              ' The bar shows finished bytes plus this file's received bytes. The
                              ' file's reported total is kept so the completion handler can add it
                              ' to LoadedBytes.
                              pb_progress.Value = e.BytesReceived + LoadedBytes
                              LastFileBytes = e.TotalBytesToReceive
                              RefreshTitle()
                          End Sub)
    End Sub

    ''' <summary>
    ''' Runs on its own thread with the file's index. It compares the temp file's MD5 with the
    ''' manifest hash for mod and mission files alike, then replaces the destination. A mismatch or
    ''' any move error shows a message, starts the executable again and ends this process.
    ''' </summary>
    Public Sub MoveDownloadedFile(ByVal fileIndex As Integer)
        Try
            Dim PathToMove As String = FilesToDo(fileIndex).GetDestinationPath
            Dim TempPath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Arma 3", "lyltmp" & fileIndex & ".tmp")
            If Hash_Generator("md5", TempPath) = FilesToDo(fileIndex).File.v_hash Then
                If My.Computer.FileSystem.FileExists(PathToMove) Then My.Computer.FileSystem.DeleteFile(PathToMove)
                My.Computer.FileSystem.MoveFile(TempPath, PathToMove, True)
            Else
                MsgBox("Datei " & FilesToDo(fileIndex).File.v_filename & " wurde fehlerhaft heruntergeladen. Dies daran liegen, dass die Verbindung zum Server gestört wurde oder während dem Download eine neue Version hochgeladen wurde. Sollte dieser Fehler öfter auftreten, wende dich bitte an den Support der Software. Versuche erneut.")
                Process.Start(System.Environment.GetCommandLineArgs(0)) 'Programm neu starten, weil irgendwas passiert ist.
                End
            End If
        Catch ex As Exception
            MsgBox("Fehler beim Überschreiben von " & FilesToDo(fileIndex).File.v_filename & ". Ist das Programm bzw eines der Programme noch geöffnet? Wenn ja, bitte schließen und dann auf OK drücken. Sollte die Fehlermeldung dann erneut auftreten, bitte an den Support der Software wenden." & vbNewLine & vbNewLine & ex.Message & vbNewLine & ex.StackTrace)
            Process.Start(System.Environment.GetCommandLineArgs(0)) 'Programm neu starten, weil irgendwas passiert ist.
            End
        End Try
    End Sub

    Public Sub New()
        InitializeComponent()
        ' Every WebClient request carries an empty user-agent header.
        Client.Headers.Add("user-agent", "")
    End Sub

    ''' <summary>
    ''' Verification and moving run on a new thread so the next download can begin at once.
    ''' CurrentFile is passed before it is incremented, and both counters advance before NextFile
    ''' reads them.
    ''' </summary>
    Private Sub Client_DownloadFileCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs) Handles Client.DownloadFileCompleted
        Dim newthread As Thread = New Thread(AddressOf MoveDownloadedFile)
        newthread.Start(CurrentFile)
        MoveThreads.Add(newthread)
        LoadedBytes += LastFileBytes
        CurrentFile += 1
        NextFile()
    End Sub

    ''' <summary>
    ''' Saves settings, removes the tray icon and ends the process.
    ''' </summary>
    Private Sub CMD_close_Click(sender As Object, e As RoutedEventArgs) Handles CMD_close.Click
        SaveSettings()
        NI.Visible = False
        End
    End Sub

    Private Sub MainWindow_MouseLeftButtonDown(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        Try
            ' DragMove throws when the left button is no longer down. That exception is ignored.
            Me.DragMove()
        Catch ex As Exception
        End Try
    End Sub


    Private Sub CMD_ts_MouseDown(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles CMD_ts.MouseDown
        Try
            ' Opens an external link through the shell. Failures, such as no handler for the link,
            ' are ignored.
            System.Diagnostics.Process.Start("ts3server://ts.gameserver.example")
        Catch
        End Try
    End Sub

    Private Sub CMD_hp_MouseDown(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles CMD_hp.MouseDown
        Try
            System.Diagnostics.Process.Start("https://forum.gameserver.example/")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Copies the ID to the clipboard and shows a confirmation for 5 seconds. A short-lived thread
    ''' then restores the label through the dispatcher.
    ''' </summary>
    Private Sub LBL_Steam_MouseDown(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles LBL_Steam.MouseDown
        Clipboard.SetText(Settings.SteamID)
        LBL_Steam.Text = "in Zwischenablage kopiert"
        Dim t As New Thread(New ThreadStart(Sub()
                                                Thread.Sleep(5000)
                                                Dispatcher.Invoke(Sub() LBL_Steam.Text = Settings.SteamID)
                                            End Sub))
        t.Start()
    End Sub

    ''' <summary>
    ''' Clearing BonusDate forces the new ID to be confirmed. CheckBonus then runs on the UI thread,
    ''' which also happens when the initializer sets the selection during startup.
    ''' </summary>
    Private Sub CMB_Steam_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CMB_Steam.SelectionChanged
        BonusDate = Date.MinValue
        Settings.SteamID = CMB_Steam.SelectedItem
        debugSteamId = Settings.SteamID
        If Not BonusOK Then CheckBonus()
        RefreshTitle()
    End Sub

    ''' <summary>
    ''' Saves the checked mods and sets CheckMods so the next check includes mod files. The check
    ''' runs on a new thread; if a cycle is already running, it only sets ReDoUpdateCheck.
    ''' </summary>
    Private Sub SelectedModsChanged()
        Settings.ActivatedMods = ModList.FindAll(Function(x) x.IsChecked).Select(Function(x) x.Name).ToList
        CheckMods = True
        Dim recheck As New Thread(AddressOf CheckUpdates) 'Einstellungen können sich auf Mods beziehen, deshalb Neuprüfung.
        recheck.Start()
    End Sub
End Class
