' 替身: COM 的 MSXML2.XMLHTTP60(此处没有 COM)。只有 Module1 调用的成员,真的发出 HTTP 请求。
Imports System.Net.Http
Imports System.Threading.Tasks

Public Class XMLHTTP60
    Private 请求 As HttpRequestMessage
    Private 异步 As Boolean
    Private 应答 As Task(Of String)

    Public Sub open(ByVal method As String, ByVal url As String, ByVal async As Boolean)
        请求 = New HttpRequestMessage(New HttpMethod(method.ToUpperInvariant()), url)
        异步 = async
    End Sub

    Public Sub setRequestHeader(ByVal name As String, ByVal value As String)
        请求.Headers.TryAddWithoutValidation(name, value)
    End Sub

    Public Sub send()
        Dim 客户端 As New HttpClient(New HttpClientHandler With {.UseProxy = False})
        应答 = 客户端.SendAsync(请求).ContinueWith(Function(t) t.Result.Content.ReadAsStringAsync().Result)
        If Not 异步 Then 应答.Wait()
    End Sub

    ' 4: 应答已到(或已失败)
    Public ReadOnly Property readyState As Integer
        Get
            ' Only 1 or 4 ever comes back here, while MSXML also reports states 0, 2 and 3.
            Return If(应答.IsCompleted, 4, 1)
        End Get
    End Property

    ' 没有应答时抛出异常
    Public ReadOnly Property responseText As String
        Get
            If Not 应答.IsCompleted Then Throw New InvalidOperationException("尚无应答")
            Return 应答.Result
        End Get
    End Property
End Class
