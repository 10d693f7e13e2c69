Imports MSXML2

Module Module1
    ''' <summary>
    ''' Sends an asynchronous GET and polls up to 20 seconds while pumping messages; returns the
    ''' response text, or "" if reading it throws.
    ''' </summary>
    Friend Function 返回网页源码(ByVal 地址 As String) As String
        Dim xml As New XMLHTTP60
        xml.open("get", 地址, True)
        ' Header value "0" is meant to force a fresh reply rather than a cached one.
        xml.setRequestHeader("If-Modified-Since", "0")
        xml.send()
        Dim sw As New Stopwatch
        sw.Start()
        Do While xml.readyState <> 4 And sw.ElapsedMilliseconds <= 20000
            Application.DoEvents()
        Loop
        sw.Stop()
        Try
            返回网页源码 = xml.responseText
        Catch ex As Exception
            返回网页源码 = ""
        End Try
    End Function
End Module
