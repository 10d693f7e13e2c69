Imports System.IO
Imports System.Net
Imports System.Threading
Imports Xunit

' 照用户的用法驱动 part.exe: Xvfb 下的进程,临时安装目录,测试内的 HttpListener 充当升级服务器。
Public Class 升级测试
    Implements IDisposable

    ''' <summary>
    ''' Each test object gets a fresh random root, so 全部文件, pkill, pgrep and Dispose touch only this
    ''' test's files and processes.
    ''' </summary>
    ReadOnly 目录 As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ReadOnly 安装 As String = Path.Combine(目录, "a", "WT")
    ReadOnly 升级 As String = Path.Combine(安装, "升级")
    ReadOnly 服务 As New HttpListener
    ''' <summary>
    ''' Keys are request paths without the leading slash; any path not present here is answered with
    ''' 404 and an empty body.
    ''' </summary>
    ReadOnly 页面 As New Dictionary(Of String, String)
    ReadOnly 请求 As New List(Of String)
    ''' <summary>
    ''' Paths listed here get a response that starts but never finishes, simulating a download cut
    ''' off midway.
    ''' </summary>
    ReadOnly 卡住 As New HashSet(Of String)
    ReadOnly 地址 As String
    Dim 头 As String
    Dim 上个OK As String = ""

    Sub New()
        ' Port 0 makes the OS pick a free loopback port, which is read here and then released so
        ' HttpListener can bind it.
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        地址 = "http://127.0.0.1:" & CType(l.LocalEndpoint, IPEndPoint).Port & "/"
        l.Stop()
        服务.Prefixes.Add(地址)
        服务.Start()
        ' Background thread, so the blocking GetContext loop does not keep the test process alive.
        Dim t As New Thread(AddressOf 应答) With {.IsBackground = True}
        t.Start()
    End Sub

    Sub 应答()
        ' The loop ends only through an exception, such as GetContext failing after 服务.Stop or
        ' Close; the empty Catch then ends the thread quietly.
        Try
            Do
                Dim c = 服务.GetContext()
                ' Unescaping turns a request for /WT/%E8%AF%B4... back into "WT/说明.txt", the same
                ' form as the 页面 keys.
                Dim p = Uri.UnescapeDataString(c.Request.Url.AbsolutePath).TrimStart("/"c)
                SyncLock 请求
                    请求.Add(p)
                End SyncLock
                头 = c.Request.Headers("If-Modified-Since")
                c.Response.StatusCode = If(页面.ContainsKey(p), 200, 404)
                c.Response.ContentType = "text/html; charset=utf-8"
                Dim b = Text.Encoding.UTF8.GetBytes(If(页面.ContainsKey(p), 页面(p), ""))
                ' Declaring 100000 bytes, writing fewer and never closing leaves the client
                ' waiting for the rest.
                If 卡住.Contains(p) Then
                    ' 只发出一部分就停住
                    c.Response.ContentLength64 = 100000
                    c.Response.OutputStream.Write(b, 0, b.Length)
                    c.Response.OutputStream.Flush()
                    Continue Do
                End If
                c.Response.OutputStream.Write(b, 0, b.Length)
                c.Response.Close()
            Loop
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reads all of stdout before WaitForExit, so a process with a full output pipe cannot block
    ''' the wait.
    ''' </summary>
    Function 运行(命令 As String, 参数 As String) As String
        Dim p = Process.Start(New ProcessStartInfo(命令, 参数) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim s = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return s
    End Function

    ' 按下新出现的消息框的 OK
    Sub 点OK()
        Dim sw = Stopwatch.StartNew()
        Do While sw.Elapsed.TotalSeconds < 60
            ' xdotool prints one window id per line; skipping the id clicked last avoids pressing
            ' a box that is still closing a second time.
            Dim id = 运行("xdotool", "search --onlyvisible --name ^OK$").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault(Function(w) w <> 上个OK)
            If id IsNot Nothing Then
                上个OK = id
                运行("xdotool", "mousemove --window " & id & " 5 5 click 1")
                Return
            End If
            Thread.Sleep(200)
        Loop
        Throw New TimeoutException("没有出现消息框")
    End Sub

    ' 布置安装目录(WT彩软.exe 替身,子文件夹里的升级程序及其 temp\),指向本机服务器,启动 part.exe
    Function 启动升级() As Process
        上个OK = ""
        Directory.CreateDirectory(Path.Combine(升级, "temp"))
        Dim 输出 = AppDomain.CurrentDomain.BaseDirectory
        ' The .dll names from GetFiles are absolute, so Path.Combine returns them unchanged; only
        ' the bare "part.exe" is joined to 输出.
        For Each f In Directory.GetFiles(输出, "*.dll").Concat({"part.exe"})
            File.Copy(Path.Combine(输出, f), Path.Combine(升级, Path.GetFileName(f)), True)
        Next
        ' The configured server address is replaced with 地址, so part.exe talks to the listener in
        ' this test.
        File.WriteAllText(Path.Combine(升级, "part.exe.config"), File.ReadAllText(Path.Combine(输出, "part.exe.config")).Replace("http://203.0.113.10/soft/WT/", 地址))
        File.Copy(Path.Combine(输出, "WT彩软.exe"), Path.Combine(安装, "WT彩软.exe"), True)
        Return Process.Start(New ProcessStartInfo("mono", "part.exe") With {.WorkingDirectory = 升级, .UseShellExecute = False})
    End Function

    Function 全部文件() As String
        ' Snapshot as sorted "path=content" pairs joined with "|"; two equal snapshots mean no
        ' file was added, removed or changed.
        Return String.Join("|", Directory.GetFiles(目录, "*", SearchOption.AllDirectories).OrderBy(Function(f) f).Select(Function(f) f & "=" & File.ReadAllText(f)))
    End Function

    <Fact>
    Sub 已是最新版时只问版本就结束()
        页面("new.txt") = "1.0.0"
        Dim p = 启动升级()
        Dim 之前 = 全部文件()
        点OK()
        Assert.True(p.WaitForExit(30000))
        Assert.Equal({"new.txt"}, 请求)
        Assert.Equal(之前, 全部文件())
    End Sub

    <Fact>
    Sub 升级复制服务器的文件并重启软件()
        页面("new.txt") = "1.1"
        页面("qd.txt") = "WT/说明.txt" & vbCrLf & "WT/data/规则.txt" & vbCrLf & "WT/../../x.txt" & vbCrLf
        页面("WT/说明.txt") = "新说明"
        页面("WT/data/规则.txt") = "新规则"
        页面("x.txt") = "出界"
        Dim p = 启动升级()
        ' A copy of mono named WT彩软 running WT彩软.exe stands in for the running software, whose
        ' exit the next asserts check.
        File.Copy("/usr/bin/mono-sgen", Path.Combine(安装, "WT彩软"))
        Dim 旧 = Process.Start(New ProcessStartInfo(Path.Combine(安装, "WT彩软"), "WT彩软.exe") With {.WorkingDirectory = 安装, .UseShellExecute = False})
        点OK()
        点OK()
        Assert.True(p.WaitForExit(30000))
        Assert.Equal("新说明", File.ReadAllText(Path.Combine(安装, "说明.txt")))
        Assert.Equal("新规则", File.ReadAllText(Path.Combine(安装, "data", "规则.txt")))
        ' The manifest entry "WT/../../x.txt" must neither be fetched nor produce any x.txt under
        ' 目录.
        Assert.DoesNotContain("x.txt", 请求)
        Assert.Empty(Directory.GetFiles(目录, "x.txt", SearchOption.AllDirectories))
        Assert.Equal("1", File.ReadAllText(Path.Combine(升级, "temp", "temp.txt")))
        Assert.True(旧.HasExited)
        ' pgrep finds a process whose command line contains the random folder name, showing the
        ' software was started again from the install.
        Assert.NotEqual("", 运行("pgrep", "-f " & Path.GetFileName(目录)))
    End Sub

    <Fact>
    Sub 升级中断或出错后再升级仍装上文件()
        页面("new.txt") = "1.1"
        页面("qd.txt") = "WT/说明.txt" & vbCrLf & "WT/data/规则.txt" & vbCrLf
        页面("WT/说明.txt") = "新说明"
        卡住.Add("WT/说明.txt")
        Dim p = 启动升级()
        点OK()
        ' Waits until the stalled file has been requested, then gives the updater a second before
        ' killing it mid-download.
        SpinWait.SpinUntil(Function() 请求.Contains("WT/说明.txt"), 30000)
        Thread.Sleep(1000)
        p.Kill()
        p.WaitForExit()
        ' 再升级: 说明.txt 这次取得到,规则.txt 取不到
        卡住.Clear()
        p = 启动升级()
        点OK()
        点OK()
        Assert.True(p.WaitForExit(30000))
        ' Exit code 0 even though 规则.txt returns 404 on this run; no such file is created and, per
        ' pgrep, no process is left running from 目录.
        Assert.Equal(0, p.ExitCode)
        Assert.Equal("新说明", File.ReadAllText(Path.Combine(安装, "说明.txt")))
        Assert.False(File.Exists(Path.Combine(安装, "data", "规则.txt")))
        Assert.Equal("", 运行("pgrep", "-f " & Path.GetFileName(目录)))
    End Sub

    <Fact>
    Sub 返回网页源码取回页面否则为空()
        页面("page") = "<p>最新开奖</p>"
        Assert.Equal("<p>最新开奖</p>", 通用模板.Module1.返回网页源码(地址 & "page"))
        ' The request sent by 返回网页源码 carries If-Modified-Since with the value "0".
        Assert.Equal("0", 头)
        服务.Stop()
        ' With the listener stopped the request fails, and an empty string comes back instead of
        ' an exception.
        Assert.Equal("", 通用模板.Module1.返回网页源码(地址 & "page"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        运行("pkill", "-f " & Path.GetFileName(目录))
        服务.Close()
        ' Processes are killed first so that nothing started from 目录 is still running when the
        ' folder is deleted.
        If Directory.Exists(目录) Then Directory.Delete(目录, True)
    End Sub
End Class
