' 替身: 宿主程序 WT彩软(不在此重建)。文件版本 1.0.0.0,一直开着,直到被关闭。
Module 替身
    Sub Main()
        System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite)
    End Sub
End Module
