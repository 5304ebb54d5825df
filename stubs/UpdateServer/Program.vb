' Stand-in for the update server (https://www.updates.example/silkworm), which can't be had here.
' Serves the updater's three calls under http://127.0.0.1:PORT/silkworm/ from DATAFOLDER:
' the version info (from options.txt), the payload download and the download log (downloadlog.txt).
' Start: dotnet run --project stubs/UpdateServer -- DATAFOLDER PORT
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' Handles one request at a time in an endless loop; option lines without an equals sign are
''' skipped, and unmatched paths or missing payload files get 404 Not found.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim dataFolder = args(0)
        Dim prefix = "http://127.0.0.1:" & args(1) & "/silkworm/"
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine("Update server stand-in on " & prefix)
        Do
            Dim context = listener.GetContext()
            Dim page = context.Request.Url.AbsolutePath.Substring("/silkworm/".Length)
            Dim body As Byte() = Nothing
            If page = "php/getversioninfo-installer.php" Then
                Dim options As New JArray()
                For Each line In File.ReadAllLines(Path.Combine(dataFolder, "options.txt"))
                    Dim pair = line.Split("="c, 2)
                    If pair.Length = 2 Then options.Add(New JObject(New JProperty("option_name", pair(0)), New JProperty("option_value", pair(1))))
                Next
                body = Encoding.UTF8.GetBytes(options.ToString())
            ElseIf page.StartsWith("download/updater/") Then
                Dim payload = Path.Combine(dataFolder, Path.GetFileName(page))
                If File.Exists(payload) Then body = File.ReadAllBytes(payload)
            ElseIf page = "php/adddownloadlog.php" Then
                Dim query = context.Request.QueryString
                File.AppendAllText(Path.Combine(dataFolder, "downloadlog.txt"),
                                   String.Join(vbTab, Date.Now.ToString("s"), query("username"), query("from"), query("to"), query("filename")) & Environment.NewLine)
                body = Encoding.UTF8.GetBytes("OK")
            End If
            If body Is Nothing Then
                context.Response.StatusCode = 404
                body = Encoding.UTF8.GetBytes("Not found")
            End If
            Console.WriteLine(context.Response.StatusCode & " " & context.Request.Url.PathAndQuery)
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub
End Module
