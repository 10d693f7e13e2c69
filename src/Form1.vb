Imports System.IO
Imports System.Net
Public Class Form1
    ''' <summary>
    ''' 最新 and 当前 hold three-character version strings; label3s is written by the worker thread and
    ''' copied into Label3 by the polling loop in Form1_Load.
    ''' </summary>
    Dim 最新, 当前, label3s As String
    ''' <summary>
    ''' 成功后重启 tells FormClosed to relaunch the main program; 出错 is set when xz throws on the worker
    ''' thread.
    ''' </summary>
    Dim 成功后重启, 出错 As Boolean
    Private Sub Form1_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Only the success branch of Form1_Load sets this flag, so failed runs just end.
        If 成功后重启 Then
            ' The main executable sits in the parent of this updater's own folder.
            Process.Start(My.Computer.FileSystem.GetParentPath(Application.StartupPath) & "\WT彩软.exe")
        End If
        End
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.TopMost = True
        当前 = FileVersionInfo.GetVersionInfo(My.Computer.FileSystem.GetParentPath(Application.StartupPath) & "\WT彩软.exe").FileVersion.Substring(0, 3)
        Dim wc As New WebClient
        wc.Proxy = Nothing
        最新 = wc.DownloadString(My.Settings.更新地址 & "new.txt").Substring(0, 3)
        Label1.Text = "最新版本号:" & 最新
        Label2.Text = "当前版本号:" & 当前
        ' Showing the form before the message boxes lets the user read both version labels.
        Me.Show()
        Me.TopMost = False
        ' Any difference counts as an update, including a remote version lower than the local one.
        If 当前 = 最新 Then
            MsgBox("当前已是最新版,无需升级!", MsgBoxStyle.MsgBoxSetForeground)
            End
        Else
            MsgBox("发现最新版,软件将关闭并升级,升级后会重启软件!", MsgBoxStyle.MsgBoxSetForeground)
            ' temp.txt holds "0" while the update runs and "1" after success.
            My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\temp\temp.txt", "0", False)
            ' The main program is closed first so its files can be overwritten.
            closeProc("WT彩软")
            Dim sw As New Stopwatch
            Dim t As New Threading.Thread(Sub()
                                              Try
                                                  xz()
                                              Catch ex As Exception
                                                  出错 = True
                                              End Try
                                          End Sub)
            sw.Restart()
            t.Start()
            ' Waits at most 120 seconds, pumping messages so the form repaints and shows the
            ' worker's progress text.
            Do While t.IsAlive And sw.ElapsedMilliseconds < 120000
                Label3.Text = label3s
                Application.DoEvents()
            Loop
            ' A worker still running at the timeout is treated as failure, the same as an
            ' exception.
            If t.IsAlive OrElse 出错 Then
                MsgBox("升级失败!", MsgBoxStyle.MsgBoxSetForeground)
                t.Abort()
                t.Join()
                Me.Close()
            Else
                Label3.Text = "升级完成"
                MsgBox("升级完成,即将重新打开软件.", MsgBoxStyle.MsgBoxSetForeground)
                My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\temp\temp.txt", "1", False)
                成功后重启 = True
                Me.Close()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reads qd.txt as a CRLF-separated list of relative paths, stages each file under temp, copies
    ''' it over the installed copy, then recreates an empty temp folder.
    ''' </summary>
    Private Sub xz()
        Dim wc As New WebClient
        Dim s() As String
        wc.Proxy = Nothing
        Dim text As String = wc.DownloadString(My.Settings.更新地址 & "qd.txt")
        s = text.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        label3s = "共需更新" & s.Length & "个文件,请稍等......"
        Application.DoEvents()
        Dim i As Integer
        For i = 0 To s.Length - 1
            label3s = "共需更新" & s.Length & "个文件,正在更新第" & i + 1 & "个请稍等......"
            Application.DoEvents()
            Dim file As String = s(i)
            Dim f2 As String = Replace(file, "/", "\")
            Dim fs As String = Application.StartupPath & "\temp\" & f2
            ' The first path segment is dropped for the target, e.g. "x/a/b.dll" is staged at
            ' temp\x\a\b.dll and installed at <parent>\a\b.dll.
            Dim 目标 As String = My.Computer.FileSystem.GetParentPath(Application.StartupPath) & "\" & Join(f2.Split(New String() {"\"}, StringSplitOptions.RemoveEmptyEntries).Skip(1).ToArray, "\")
            ' Entries whose resolved paths fall outside the temp folder or the parent folder are
            ' skipped.
            If Not 在目录内(Application.StartupPath & "\temp", fs) OrElse Not 在目录内(My.Computer.FileSystem.GetParentPath(Application.StartupPath), 目标) Then
                Continue For
            End If
            ' Already staged files are reused; downloading to .part and then renaming means a file
            ' only appears under its real name once fully downloaded.
            If Not My.Computer.FileSystem.FileExists(fs) Then
                建文件夹(Application.StartupPath & "\temp", f2)
                wc.DownloadFile(My.Settings.更新地址 & file, fs & ".part")
                My.Computer.FileSystem.MoveFile(fs & ".part", fs)
            End If
            My.Computer.FileSystem.CopyFile(fs, 目标, True)
        Next
        label3s = "全部更新成功!"
        Application.DoEvents()
        My.Computer.FileSystem.DeleteDirectory(Application.StartupPath & "\temp", FileIO.DeleteDirectoryOption.DeleteAllContents)
        ' Waits until the deletion is visible before recreating the folder.
        Do While My.Computer.FileSystem.DirectoryExists(Application.StartupPath & "\temp")
            Application.DoEvents()
        Loop
        My.Computer.FileSystem.CreateDirectory(Application.StartupPath & "\temp")
        My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\temp\temp.txt", "1", False)
    End Sub
    ''' <summary>
    ''' The trailing separator on the root stops "C:\app\temp2" from passing as inside
    ''' "C:\app\temp".
    ''' </summary>
    Private Function 在目录内(ByVal 目录 As String, ByVal 路径 As String) As Boolean
        Dim 根 As String = Path.GetFullPath(目录).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Return Path.GetFullPath(路径).StartsWith(根, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' The last segment of 子路径 is treated as the file name, so only the folders before it are
    ''' considered.
    ''' </summary>
    Private Sub 建文件夹(ByVal 母文件夹 As String, ByVal 子路径 As String)
        Dim 文件名() As String
        文件名 = 子路径.Split(New String() {"\"}, StringSplitOptions.RemoveEmptyEntries)
        Dim b As New List(Of String)
        Dim i As Integer
        For i = 0 To 文件名.Length - 2
            If Not My.Computer.FileSystem.FileExists(母文件夹 + "\" + 文件名(i)) Then
                b.Add(文件名(i))
                My.Computer.FileSystem.CreateDirectory(母文件夹 + "\" + Join(b.ToArray, "\"))
            End If
        Next
    End Sub
    ''' <summary>
    ''' Asks each matching process to close its main window and kills it if that fails or it is
    ''' still running after 10 seconds; returns True if any process matched.
    ''' </summary>
    Private Function closeProc(ByVal ProcName As String) As Boolean
        Dim success As Boolean = False
        For Each proc As Process In Process.GetProcesses
            If proc.ProcessName = ProcName Then
                If Not proc.CloseMainWindow OrElse Not proc.WaitForExit(10000) Then
                    proc.Kill()
                End If
                success = True
            End If
        Next
        Return success
    End Function
End Class
