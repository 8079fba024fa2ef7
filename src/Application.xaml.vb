' At startup the application kills every other process with its own name. If it is running as an
' update copy, it replaces its target executable with itself, launches that target and exits.
' Otherwise it deletes leftover update copies from its folder and handles an optional "-test"
' argument. It then fills the shared steamIDs set.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows

Partial Public Class Application

    ''' <summary>
    ''' This set stays Nothing until Startup finishes, and also after the early exits for an update
    ''' or a test run.
    ''' </summary>
    Public Shared steamIDs As HashSet(Of Long)


    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        For Each p In Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName)
            ' The Id check spares only the current process.
            If Not p.Id = Process.GetCurrentProcess.Id Then
                p.Kill()
            End If
        Next
        Dim exe As String = System.Reflection.Assembly.GetExecutingAssembly.Location()
        If System.IO.Path.GetFileName(exe).StartsWith("ELROREXMelviLiaLauncherUpdate") Then
            ' The part after the first "#" names the target, e.g.
            ' "ELROREXMelviLiaLauncherUpdate#Launcher.exe" gives "Launcher.exe".
            Dim newexe = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, System.IO.Path.GetFileName(exe).Split("#"c)(1))
            ' The old file is deleted first because CopyFile without overwrite fails when the
            ' target already exists.
            My.Computer.FileSystem.DeleteFile(newexe)
            My.Computer.FileSystem.CopyFile(exe, newexe)
            System.Threading.Thread.Sleep(1000)
            ' End stops this copy at once, so the later startup steps run only in the relaunched
            ' target.
            Process.Start(newexe)
            End
        End If

        ' The "#" in the pattern limits deletion to update copies that name a target.
        For Each file As String In My.Computer.FileSystem.GetFiles(AppDomain.CurrentDomain.BaseDirectory, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "ELROREXMelviLiaLauncherUpdate*#*.exe")
            System.IO.File.Delete(file)
        Next

        ' "-test" as the first argument shows the three lookups and exits before steamIDs is set.
        If Environment.GetCommandLineArgs.Count > 1 Then
            If Environment.GetCommandLineArgs()(1) = "-test" Then
                MsgBox("GetSteamIDs:" + vbNewLine + String.Join(vbNewLine, Funktionen.GetSteamIDs))
                MsgBox("GetArmaProfileNames:" + vbNewLine + String.Join(vbNewLine, Funktionen.GetArmaProfileNames))
                MsgBox("GetArmaPath:" + vbNewLine + Funktionen.GetArmaPath)
                End
            End If
        End If

        steamIDs = Funktionen.GetSteamIDs()


    End Sub


    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden()>
        Get
            ' A new AssemblyInfo is built on each read.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
