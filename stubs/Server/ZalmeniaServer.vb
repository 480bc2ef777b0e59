' Stands in for the Zalmenia web server and for the update (updates.example) and portal
' (portal.example) hosts. Usage: mono ZalmeniaServer.exe PORT DATAFOLDER
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Answers HTTP requests one at a time: Main hands each to Answer, which fills the body and may
''' change the status and content type it receives ByRef (200 and HTML by default), and any
''' exception Answer throws becomes a 500 carrying the message as plain text. Answer routes by host:
''' files from the downloads folder for the update host, portal.html for the portal host, and for
''' any other host the add-in's upload, configuration and pop-up paths, with a 404 page for
''' everything else. The configuration and pop-up paths look the account up in accounts.txt, whose
''' lines are user;key;company;config file. Uploads go to a folder per mail id under mails, which
''' the pop-up page later reads back.
''' </summary>
Module ZalmeniaServer

    Dim dataDir As String
    ' One byte to one character and back, so uploaded files keep their bytes.
    Dim latin As Encoding = Encoding.GetEncoding(28591)

    Sub Main(ByVal args() As String)
        dataDir = args(1)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://*:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Zalmenia server listening on http://*:" & args(0) & "/ with data in " & dataDir)
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim code As Integer = 200
            Dim type As String = "text/html; charset=utf-8"
            Dim body() As Byte
            Try
                body = Answer(ctx.Request, code, type)
            Catch ex As Exception
                code = 500
                type = "text/plain"
                body = Encoding.UTF8.GetBytes(ex.Message)
            End Try
            Try
                ctx.Response.StatusCode = code
                ctx.Response.ContentType = type
                ctx.Response.ContentLength64 = body.Length
                ctx.Response.OutputStream.Write(body, 0, body.Length)
                ctx.Response.Close()
            Catch ex As Exception
                Console.WriteLine("Could not answer: " & ex.Message)
            End Try
        Loop
    End Sub

    ' Routes by host, then by path.
    Function Answer(ByVal req As HttpListenerRequest, ByRef code As Integer, ByRef type As String) As Byte()
        Dim q = req.QueryString
        Dim p As String = req.Url.AbsolutePath
        Select Case req.Url.Host
            Case "updates.example"
                Dim f As String = Path.Combine(dataDir, "downloads", Path.GetFileName(p))
                If p.StartsWith("/support/downloads/") AndAlso File.Exists(f) Then
                    type = If(f.EndsWith(".txt"), "text/plain", "application/octet-stream")
                    Return File.ReadAllBytes(f)
                End If
            Case "portal.example"
                If p = "/" Then Return File.ReadAllBytes(Path.Combine(dataDir, "portal.html"))
            Case Else
                If p = "/zalmenia/outlook/file_upload.php" Then
                    If q("accountCheck") = "1" Then Return Text(If(FindAccount(q("user"), q("okey"), q("cmpcd")) Is Nothing, "0", "1"))
                    Return Text(Upload(req, MailDir(q("mailId")), q("fileCheck") = "1"))
                ElseIf p = "/zalmenia/outlook/email_in.php" Then
                    Dim conf As String = FindAccount(q("uname"), q("pkey"), q("cmpcd"))
                    If conf Is Nothing Then Return Page("Zalmenia error", "<p>Unknown account.</p>")
                    type = "text/xml; charset=utf-8"
                    Return File.ReadAllBytes(Path.Combine(dataDir, conf))
                ElseIf p = "/zalmenia/outlook/olpopup.php" Then
                    File.AppendAllText(Path.Combine(dataDir, "popups.txt"), req.Url.PathAndQuery & vbLf)
                    If FindAccount(q("uname"), q("pkey"), q("cmpcd")) Is Nothing Then Return Page("Zalmenia error", "<p>Unknown account.</p>")
                    Return Page("Zalmenia pop-up", Popup(q))
                End If
        End Select
        code = 404
        Return Page("Not found", "<p>" & WebUtility.HtmlEncode(p) & "</p>")
    End Function

    ' Returns the configuration file of the account, or Nothing when there is no such account.
    Function FindAccount(ByVal user As String, ByVal key As String, ByVal company As String) As String
        For Each line As String In File.ReadAllLines(Path.Combine(dataDir, "accounts.txt"))
            Dim f() As String = line.Split(";"c)
            If Not line.StartsWith("#") AndAlso f.Length = 4 AndAlso f(0) = user AndAlso f(1) = key AndAlso f(2) = company Then Return f(3)
        Next
        Return Nothing
    End Function

    Function MailDir(ByVal mailId As String) As String
        Return Path.Combine(dataDir, "mails", Path.GetFileName(mailId))
    End Function

    ' fileCheck: "1" when the mail's folder is there, else "0" and the folder is made.
    ' Otherwise keeps the one file of the multipart body in the mail's folder.
    Function Upload(ByVal req As HttpListenerRequest, ByVal dir As String, ByVal fileCheck As Boolean) As String
        If fileCheck Then
            If Directory.Exists(dir) Then Return "1"
            Directory.CreateDirectory(dir)
            Return "0"
        End If
        Dim ms As New MemoryStream
        req.InputStream.CopyTo(ms)
        Dim body As String = latin.GetString(ms.ToArray())
        Dim boundary As String = Regex.Match(req.ContentType, "boundary=""?([^"";]+)").Groups(1).Value
        Dim name As String = Regex.Match(body, "filename=""([^""]*)""").Groups(1).Value
        name = name.Substring(Math.Max(name.LastIndexOf("/"), name.LastIndexOf("\")) + 1)
        Dim start As Integer = body.IndexOf(vbCrLf & vbCrLf) + 4
        Dim data As String = body.Substring(start, body.IndexOf(vbCrLf & "--" & boundary, start) - start)
        Directory.CreateDirectory(dir)
        File.WriteAllBytes(Path.Combine(dir, name), latin.GetBytes(data))
        Return "1"
    End Function

    ' What the pop-up request carried, and what its mail's folder holds.
    Function Popup(ByVal q As Specialized.NameValueCollection) As String
        Dim s As New StringBuilder
        For Each k As String In {"apmid", "cntFlag", "email", "sname", "email_fname", "JBCID", "RECID", "frameWidth", "PHeight", "PWidth", "emailid", "mailId"}
            s.Append(Row(k, q(k)))
        Next
        s.Append(Row("subj", (q("subj") & "").Replace("$qt$", """").Replace("$@*", "\").Replace("/$@", "+").Replace("@**$", "%").Replace("$*^", "&").Replace("@*@", ")").Replace("*@*", "(").Replace("@*$", "#").Replace("/@$", "'")))
        Dim dir As String = MailDir(q("mailId") & "")
        If q("mailId") <> "" AndAlso Directory.Exists(dir) Then
            Dim files As New List(Of String)
            For Each f As String In Directory.GetFiles(dir)
                If Array.IndexOf({"atmt_details.php", "mail_details.php", "message.html"}, Path.GetFileName(f)) < 0 Then files.Add(Path.GetFileName(f))
            Next
            files.Sort()
            s.Append(Row("attachments", String.Join(", ", files)))
            s.Append(Row("atmnts", PhpVar(Path.Combine(dir, "atmt_details.php"), "atmnts").Replace("^", ", ")))
            For Each k As String In {"email_to", "email_cc", "email_time", "email_rcpts"}
                s.Append(Row(k, PhpVar(Path.Combine(dir, "mail_details.php"), k)))
            Next
            s.Append(Row("message", If(File.Exists(Path.Combine(dir, "message.html")), "received", "none")))
        End If
        Return s.ToString()
    End Function

    ' The value of $name='...' in the uploaded PHP file, "" when absent.
    Function PhpVar(ByVal file As String, ByVal name As String) As String
        If Not IO.File.Exists(file) Then Return ""
        Dim m As Match = Regex.Match(IO.File.ReadAllText(file), "\$" & name & "='((?:\\.|[^'\\])*)'")
        Return Regex.Replace(m.Groups(1).Value, "\\(.)", "$1")
    End Function

    Function Row(ByVal name As String, ByVal value As String) As String
        Return "<p id=""" & name & """>" & name & ": " & WebUtility.HtmlEncode(value) & "</p>" & vbLf
    End Function

    Function Page(ByVal title As String, ByVal content As String) As Byte()
        Return Text("<html><head><title>" & title & "</title></head><body><h1>" & title & "</h1>" & vbLf & content & "</body></html>")
    End Function

    Function Text(ByVal s As String) As Byte()
        Return Encoding.UTF8.GetBytes(s)
    End Function

End Module
