''' <summary>
''' On load, any running process named updater is stopped, then nine staged files in the startup
''' folder (updater.exe, system.ini and seven images under theme) are promoted over their live
''' copies wherever a copy with a "new" prefix exists. Each swap deletes the live file, renames the
''' staged file to the live name in the same folder, then deletes the staged path. A shared flag
''' records whether any swap happened, and only then is updater.exe started again. The form disposes
''' itself before the Load handler returns.
''' </summary>
Public Class frmMain
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Starts False; any one of the nine swap blocks sets it, and it alone decides the restart
        ' at the end.
        Dim changed As Boolean = False
        For Each proc As Process In System.Diagnostics.Process.GetProcesses()
            ' ProcessName carries no ".exe" and the match is case-sensitive, so any process named
            ' exactly "updater" is killed, wherever it runs from. A running exe cannot be
            ' replaced, so this comes before the swaps, and Kill does not wait for the process to
            ' end, so WaitForExit does.
            If proc.ProcessName.Equals("updater") Then
                proc.Kill()
                proc.WaitForExit()
            End If
        Next

        ' The live file is deleted first because RenameFile throws if a file with the target name
        ' already exists. File.Delete does nothing when the live file is absent, so a first
        ' install also works.
        If System.IO.File.Exists(Application.StartupPath & "\newupdater.exe") = True Then
            System.IO.File.Delete(Application.StartupPath & "\updater.exe")
            ' RenameFile takes a bare new name, not a path, so the renamed file stays in the
            ' startup folder.
            My.Computer.FileSystem.RenameFile(Application.StartupPath & "\newupdater.exe", "updater.exe")
            ' The rename has already moved the staged file, so this path no longer exists and
            ' File.Delete simply returns without error.
            System.IO.File.Delete(Application.StartupPath & "\newupdater.exe")

            changed = True
        End If

        If System.IO.File.Exists(Application.StartupPath & "\newsystem.ini") = True Then
            System.IO.File.Delete(Application.StartupPath & "\system.ini")
            My.Computer.FileSystem.RenameFile(Application.StartupPath & "\newsystem.ini", "system.ini")
            System.IO.File.Delete(Application.StartupPath & "\newsystem.ini")

            changed = True
        End If

        ' Theme images follow the same delete, rename, delete steps inside the theme subfolder.
        ' For example, theme\newoverall_bar.png replaces theme\overall_bar.png.
        If System.IO.File.Exists(Application.StartupPath & "\theme\newoverall_bar.png") = True Then
            System.IO.File.Delete(Application.StartupPath & "\theme\overall_bar.png")
            My.Computer.FileSystem.RenameFile(Application.StartupPath & "\theme\newoverall_bar.png", "overall_bar.png")
            System.IO.File.Delete(Application.StartupPath & "\theme\newoverall_bar.png")

            changed = True
        End If

        If System.IO.File.Exists(Application.StartupPath & "\theme\newpatch_bar.png") = True Then
            System.IO.File.Delete(Application.StartupPath & "\theme\patch_bar.png")
            My.Computer.FileSystem.RenameFile(Application.StartupPath & "\theme\newpatch_bar.png", "patch_bar.png")
            System.IO.File.Delete(Application.StartupPath & "\theme\newpatch_bar.png")

            changed = True
        End If

        If System.IO.File.Exists(Application.StartupPath & "\theme\newbutton_click.png") = True Then
            System.IO.File.Delete(Application.StartupPath & "\theme\button_click.png")
            My.Computer.FileSystem.RenameFile(Application.StartupPath & "\theme\newbutton_click.png", "button_click.png")
            System.IO.File.Delete(Application.StartupPath & "\theme\newbutton_click.png")

            changed = True
        End If

        If System.IO.File.Exists(Application.StartupPath & "\theme\newbutton_hover.png") = True Then
            System.IO.File.Delete(Application.StartupPath & "\theme\button_hover.png")
            My.Computer.FileSystem.RenameFile(Application.StartupPath & "\theme\newbutton_hover.png", "button_hover.png")
            System.IO.File.Delete(Application.StartupPath & "\theme\newbutton_hover.png")

            changed = True
        End If

        If System.IO.File.Exists(Application.StartupPath & "\theme\newbutton_normal.png") = True Then
            System.IO.File.Delete(Application.StartupPath & "\theme\button_normal.png")
            My.Computer.FileSystem.RenameFile(Application.StartupPath & "\theme\newbutton_normal.png", "button_normal.png")
            System.IO.File.Delete(Application.StartupPath & "\theme\newbutton_normal.png")

            changed = True
        End If

        If System.IO.File.Exists(Application.StartupPath & "\theme\newbutton_updating.png") = True Then
            System.IO.File.Delete(Application.StartupPath & "\theme\button_updating.png")
            My.Computer.FileSystem.RenameFile(Application.StartupPath & "\theme\newbutton_updating.png", "button_updating.png")
            System.IO.File.Delete(Application.StartupPath & "\theme\newbutton_updating.png")

            changed = True
        End If

        If System.IO.File.Exists(Application.StartupPath & "\theme\newupdater_bg.png") = True Then
            System.IO.File.Delete(Application.StartupPath & "\theme\updater_bg.png")
            My.Computer.FileSystem.RenameFile(Application.StartupPath & "\theme\newupdater_bg.png", "updater_bg.png")
            System.IO.File.Delete(Application.StartupPath & "\theme\newupdater_bg.png")

            changed = True
        End If

        ' If no staged file was found, updater stays stopped, because the kill loop above runs
        ' whether or not anything changes.
        If changed = True Then
            ' Starts the updater.exe that may have just been swapped in. It is found by its full
            ' path under the startup folder.
            Process.Start(Application.StartupPath & "\updater.exe")
        End If

        ' Dispose is the last step of Load.
        Me.Dispose()
    End Sub

End Class
