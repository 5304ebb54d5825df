Imports System.IO
Imports System.Net

Public Module generic
    ''' <summary>
    ''' Returns the whole response body as a string, or Nothing when anything throws, including
    ''' timeouts, unreachable hosts and error statuses raised by GetResponse.
    ''' </summary>
    Public Function getWebRequest(url As String)
        Try
            ' Systems not on Windows 10 or 11 fetch over plain http instead.
            If isOldMachine() Then
                url = url.Replace("https", "http")
            End If
            Dim Request As HttpWebRequest = HttpWebRequest.Create(New Uri(url))
            ' Five minutes, in milliseconds.
            Request.Timeout = 300000
            Request.Method = "GET"
            Dim Response As HttpWebResponse = Request.GetResponse
            Dim ResponseStream As Stream = Response.GetResponseStream
            Dim Reader As StreamReader = New StreamReader(ResponseStream)
            Dim str = Reader.ReadToEnd
            Reader.Close()
            Response.Close()
            Reader.Dispose()
            Response.Dispose()
            getWebRequest = str
        Catch ex As Exception
            getWebRequest = Nothing
        End Try
    End Function
    Public Function isOldMachine()
        ' A version such as 6.1.7601.65536 gives True, and 10.0.19045.0 gives False.
        Dim str As String = Environment.OSVersion.Version.ToString
        If Not (str.StartsWith("10.") OrElse str.StartsWith("11.")) Then
            isOldMachine = True
        Else
            isOldMachine = False
        End If
    End Function
End Module
