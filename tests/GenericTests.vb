Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading.Tasks
Imports Xunit

''' <summary>
''' Checks getWebRequest against a throwaway local HttpListener: ServeOnce picks a free port by
''' binding a TcpListener to port 0 and releasing it, then a background task answers exactly one
''' request and stops the listener, so each test can make only a single request. A 200 reply must
''' come back as the exact body string, here a one-entry option JSON array, while a 404 reply must
''' yield Nothing.
''' </summary>
Public Class GenericTests
    ' Answers one request on 127.0.0.1 with the given status and body, and returns its URL.
    Private Shared Function ServeOnce(status As Integer, body As String) As String
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/silkworm/"
        probe.Stop()
        Dim listener As New HttpListener()
        listener.Prefixes.Add(url)
        listener.Start()
        Task.Run(Sub()
                     Dim context = listener.GetContext()
                     context.Response.StatusCode = status
                     Dim bytes = Encoding.UTF8.GetBytes(body)
                     context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                     context.Response.Close()
                     listener.Stop()
                 End Sub)
        Return url & "php/getversioninfo-installer.php"
    End Function

    <Fact>
    Public Sub GetWebRequestReturnsTheBodyTheServerSent()
        Dim json = "[{""option_name"":""fileversion"",""option_value"":""3.2.1.0""}]"
        Assert.Equal(json, CStr(getWebRequest(ServeOnce(200, json))))
    End Sub

    <Fact>
    Public Sub GetWebRequestReturnsNothingWhereTheRequestFails()
        Assert.Null(getWebRequest(ServeOnce(404, "Not found")))
    End Sub
End Class
