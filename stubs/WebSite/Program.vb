' Stand-in for the web sites that get_CtyMng names (lotw-list.example, www.country-files.com,
' www.425dxn.org, www.qrz.com, www.jarl.com), on http://127.0.0.1:PORT/. A page of
' https://HOST/PATH is asked for as /HOST/PATH (the downloads and the browser stand-in do that when
' STUB_WEB_BASE points here). Files come from site/; the LoTW date, the cty.dat zip, the QRZ.com
' lookup and the JARL member search are computed from the data files there.
'   mono WebSite.exe PORT
Imports System.IO.Compression
Imports System.Net
Imports System.Text

Module Program
    Private ReadOnly Site As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "site")

    Sub Main(args As String())
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("listening on " & listener.Prefixes.First())
        Do
            Dim context = listener.GetContext()
            Try
                Serve(context)
            Catch ex As Exception
                Console.Error.WriteLine(ex)
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        Loop
    End Sub

    Private Sub Serve(context As HttpListenerContext)
        Dim request = context.Request
        Dim page = Uri.UnescapeDataString(request.Url.AbsolutePath).TrimStart("/"c)
        Console.WriteLine(request.HttpMethod & " /" & page & request.Url.Query)
        Dim body As Byte() = Nothing
        Dim type = "text/html; charset=utf-8"
        If page = "lotw-list.example/lotw-users-list" Then
            body = Text("<h1><strong>LoTW Users (<strong>- updated on <strong><strong><span class=d>" &
                        File.GetLastWriteTimeUtc(SitePath("lotw-list.example/lotw/lotw1.txt")).ToString("yyyy-MM-dd HH:mm:ss") &
                        "</span></strong></strong>)</strong></h1>")
        ElseIf page.StartsWith("www.country-files.com/cty/download/cty-") AndAlso page.EndsWith(".zip") Then
            body = CtyZip()
            type = "application/zip"
        ElseIf page.StartsWith("www.qrz.com/lookup/") Then
            body = Text(QrzPage(page.Substring("www.qrz.com/lookup/".Length)))
        ElseIf page = "www.jarl.com/Page/Search/MemberSearch.aspx" AndAlso request.QueryString("txtCallSign") IsNot Nothing Then
            body = Encoding.UTF8.GetBytes(JarlAnswer(request.QueryString("txtCallSign").Trim()))
        Else
            Dim file = SitePath(page)
            If Directory.Exists(file) Then file = Path.Combine(file, "index.html")
            If IO.File.Exists(file) Then
                body = IO.File.ReadAllBytes(file)
                If Not file.EndsWith(".html") AndAlso Not file.EndsWith(".aspx") Then type = "text/plain; charset=utf-8"
            End If
        End If
        If body Is Nothing Then
            context.Response.StatusCode = 404
            Return
        End If
        context.Response.ContentType = type
        context.Response.OutputStream.Write(body, 0, body.Length)
    End Sub

    Private Function SitePath(page As String) As String
        Return Path.Combine(Site, page.Replace("/"c, Path.DirectorySeparatorChar))
    End Function

    Private Function Text(html As String) As Byte()
        Return Encoding.UTF8.GetBytes("<html><body>" & html & vbLf & "</body></html>" & vbLf)
    End Function

    ''' <summary>The zip that www.country-files.com offers: site/www.country-files.com/cty/cty.dat as its entry cty.dat.</summary>
    Private Function CtyZip() As Byte()
        Using stream As New MemoryStream
            Using zip As New ZipArchive(stream, ZipArchiveMode.Create, True)
                Using entry = zip.CreateEntry("cty.dat").Open()
                    Dim data = File.ReadAllBytes(SitePath("www.country-files.com/cty/cty.dat"))
                    entry.Write(data, 0, data.Length)
                End Using
            End Using
            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>Lines "call,rest" of a data file, as a dictionary of call to rest.</summary>
    Private Function Table(name As String) As Dictionary(Of String, String)
        Return File.ReadAllLines(SitePath(name)).Where(Function(l) l.Contains(",")).
            ToDictionary(Function(l) l.Split(","c)(0), Function(l) l.Substring(l.IndexOf(","c) + 1))
    End Function

    ''' <summary>The lookup page: a "QSL:" line for a call with a QSL entry in qrz.csv.</summary>
    Private Function QrzPage(callsign As String) As String
        Dim qsl As String = Nothing
        If Table("www.qrz.com/qrz.csv").TryGetValue(callsign, qsl) Then
            Return "<h1>" & callsign & "</h1>" & vbLf & "<p><b>QSL:</b> " & qsl & "</p>"
        End If
        Return "<h1>" & callsign & "</h1>" & vbLf & "<p>No QSL information</p>"
    End Function

    ''' <summary>
    ''' The search form with its answer for a call ("/CALL" for a JARL member abroad), from
    ''' members.csv: the "検索結果 " line, the call and two lines about its membership.
    ''' </summary>
    Private Function JarlAnswer(callsign As String) As String
        Dim key = callsign.Split("/"c).Last().Trim()
        Dim member As String = Nothing
        Dim answer = "<div>検索結果 0件</div><div>該当するコールサインはありません。</div>"
        If Table("www.jarl.com/members.csv").TryGetValue(key, member) Then
            answer = "<div>検索結果 1件</div><div>" & key & "</div><div>" & member.Replace(",", "</div><div>") & "</div>"
        End If
        Return File.ReadAllText(SitePath("www.jarl.com/Page/Search/MemberSearch.aspx")).Replace("</form>", "</form>" & answer)
    End Function
End Module
