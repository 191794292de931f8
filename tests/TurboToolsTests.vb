Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports Xunit
Imports T = TurboTools.TurboTools

' One HttpListener for the tests that speak HTTP, called on 127.0.0.1; its prefix takes any host name
' so that it can also stand as the proxy for another host. It answers with the request line,
' the content type and the body it received, under the status that a "status" query asks for.
Module EchoServer
    ''' <summary>
    ''' Reading Port runs Start once when the module is first used, and Url is declared after Port
    ''' because module fields initialise in order and Url needs the port already chosen.
    ''' </summary>
    Public ReadOnly Port As Integer = Start()
    Public ReadOnly Url As String = "http://127.0.0.1:" & Port & "/"

    Private Function Start() As Integer
        ' Binding port 0 lets the system pick a free port, which is read and released so that
        ' HttpListener can take it next.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim freePort As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim listener As New HttpListener()
        ' The "*" host lets the listener accept requests whatever their Host header, so a request
        ' proxied for another host still lands here.
        listener.Prefixes.Add("http://*:" & freePort & "/")
        listener.Start()
        ' A background thread does not keep the test process alive after the tests finish, though
        ' this loop never ends on its own.
        Dim worker As New Thread(
            Sub()
                While True
                    ' GetContext blocks until a request arrives, so requests are answered one at a
                    ' time in arrival order.
                    Dim context As HttpListenerContext = listener.GetContext()
                    Dim body As String = New StreamReader(context.Request.InputStream).ReadToEnd()
                    ' The status must be set before anything is written to the output stream,
                    ' since writing sends the headers.
                    If context.Request.QueryString("status") IsNot Nothing Then context.Response.StatusCode = CInt(context.Request.QueryString("status"))
                    ' For a request made through a proxy, RawUrl holds the full absolute URL, and
                    ' GetSourceSendsTheRequestThroughTheProxy checks for exactly that.
                    Dim answer As Byte() = Encoding.UTF8.GetBytes(context.Request.HttpMethod & " " & context.Request.RawUrl & vbLf & context.Request.ContentType & vbLf & body)
                    context.Response.OutputStream.Write(answer, 0, answer.Length)
                    context.Response.Close()
                End While
            End Sub) With {.IsBackground = True}
        worker.Start()
        Return freePort
    End Function
End Module

Public Class TurboToolsTests

    <Fact>
    Public Sub GetXmlValuesReadsTheNamedChildrenAndGivesOneEmptyResultForNoMatch()
        Dim doc As New XmlDocument()
        ' The first i has an attribute on n and an extra o child that must be skipped, and the
        ' second i has an n with no attributes.
        doc.LoadXml("<r><i><n a=""1"">x</n><o>-</o></i><i><n>y</n></i></r>")
        Dim found As T.XmlResult() = T.GetXmlValues(doc, "/r/i", "n")
        Assert.Equal({"x", "y"}, found.Select(Function(f) f.InnerText))
        Assert.Equal("1", found(0).AttributeCollection("a").Value)
        ' A path that matches nothing still yields one result, with empty text and a null
        ' attribute collection rather than an empty array.
        Dim none As T.XmlResult() = T.GetXmlValues(doc, "/r/missing", "n")
        Assert.Equal("", Assert.Single(none).InnerText)
        Assert.Null(none(0).AttributeCollection)
    End Sub

    <Fact>
    Public Sub XmlChangeValueSetsEachMatchedPathAndPassesOverTheRest()
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllText(file, "<r><a>old</a><b>keep</b></r>")
        ' The second path matches no node, so the call must go on without throwing and leave the
        ' document otherwise unchanged.
        T.XmlChangeValue(file, {New T.XMLPathValue With {.XMLPath = "/r/a", .Value = "new"}, New T.XMLPathValue With {.XMLPath = "/r/none", .Value = "x"}})
        Dim doc As New XmlDocument()
        doc.Load(file)
        Assert.Equal("<r><a>new</a><b>keep</b></r>", doc.DocumentElement.OuterXml)
    End Sub

    <Fact>
    Public Sub GetSourceReturnsTheBodyAlsoOnAnErrorStatus()
        Assert.StartsWith("GET /page" & vbLf, T.GetSource(EchoServer.Url & "page"))
        ' The echo server answers this request with status 404, so GetSource must return the body
        ' of an error response instead of an error text; Nothing is given for the proxy argument.
        Assert.StartsWith("GET /gone?status=404" & vbLf, T.GetSource(EchoServer.Url & "gone?status=404", Nothing, 5000))
        Assert.Equal("Error: Empty URL", T.GetSource(""))
    End Sub

    <Fact>
    Public Sub GetSourceSendsTheRequestThroughTheProxy()
        ' The .invalid top-level domain never resolves, so the response can only come from the
        ' echo server acting as the proxy.
        Assert.StartsWith("GET http://turbotools.invalid/via-proxy" & vbLf, T.GetSource("http://turbotools.invalid/via-proxy", "127.0.0.1:" & EchoServer.Port))
    End Sub

    <Fact>
    Public Sub PostNoProxiesPostsAFormAsMultipart()
        Dim answer As String = T.PostNoProxies(EchoServer.Url & "form", New NameValueCollection From {{"name", "Zoë"}, {"n", "2"}})
        ' The echoed content type carries the generated boundary, so only its start is checked.
        Assert.StartsWith("POST /form" & vbLf & "multipart/form-data; boundary=", answer)
        ' The value "Zoë" checks that non-ASCII text reaches the server intact, since the server
        ' decodes the body as UTF-8.
        Assert.Contains("Content-Disposition: form-data; name=""name""" & Environment.NewLine & Environment.NewLine & "Zoë" & Environment.NewLine, answer)
        Assert.Contains("name=""n""" & Environment.NewLine & Environment.NewLine & "2" & Environment.NewLine, answer)
        Assert.Equal("Error: Empty URL", T.PostNoProxies("", New NameValueCollection()))
    End Sub

    <Fact>
    Public Sub PostNoProxiesPostsAnUrlEncodedString()
        ' The string is expected back byte for byte, so "%20" must be sent as given and not
        ' encoded again.
        Assert.Equal("POST /login" & vbLf & "application/x-www-form-urlencoded" & vbLf & "user=a%20b&n=2", T.PostNoProxies(EchoServer.Url & "login", "user=a%20b&n=2"))
    End Sub

    <Fact>
    Public Sub AesRoundTripsAndAWrongPasswordGivesNoPlainText()
        Dim cipher As String = T.AES_Encrypt("secret text ü", "pass")
        ' The cipher must be valid Base64 whose bytes are not simply the UTF-8 plain text.
        Assert.NotEqual("secret text ü", Encoding.UTF8.GetString(Convert.FromBase64String(cipher)))
        Assert.Equal("secret text ü", T.AES_Decrypt(cipher, "pass"))
        ' Decrypting with the wrong password must return rather than throw, and any text other
        ' than the plain text passes.
        Assert.NotEqual("secret text ü", T.AES_Decrypt(cipher, "wrong"))
    End Sub

    <Fact>
    Public Sub SpinTextPicksOneOptionOfEachGroupNestedOnesToo()
        ' The nested group sits inside the second option, so exactly three outputs are possible.
        Assert.Contains(T.SpinText("{Hi|Hello {you|all}}!"), {"Hi!", "Hello you!", "Hello all!"})
    End Sub

    <Fact>
    Public Sub SafeStringRemovesLineBreaksAndTrims()
        ' The breaks are dropped without a space, so " a", " b" and " " join to " a b " and
        ' trimming leaves "a b".
        Assert.Equal("a b", T.SafeString(" a" & vbCrLf & " b" & vbLf & " "))
    End Sub

    <Fact>
    Public Sub GetProcessorIdIsFormedFromThisMachinesCpuinfo()
        Dim id As String = T.GetProcessorId()
        Assert.Matches("^[0-9A-F]{16}$", id)
        ' Only the first line for each key is kept, as the stub does, which means the first
        ' processor's block; splitting with a limit of 2 keeps any colons in the value.
        Dim info As Dictionary(Of String, String) = IO.File.ReadAllLines("/proc/cpuinfo").Where(Function(l) l.Contains(":")).
            GroupBy(Function(l) l.Split(":"c)(0).Trim()).ToDictionary(Function(g) g.Key, Function(g) g.First().Split({":"c}, 2)(1).Trim())
        ' The upper eight hex digits hold the feature bits and the lower eight hold the signature.
        Dim low As Long = Convert.ToInt64(id.Substring(8), 16)
        If info.ContainsKey("flags") Then
            ' In the stub's table of flag names, "sse2" is the name at bit 26.
            Assert.Equal(info("flags").Split(" "c).Contains("sse2"), (Convert.ToInt64(id.Substring(0, 8), 16) And (1L << 26)) <> 0)
            ' Family is base plus extended family; for family 25 the stub stores min(25,15)=15 in
            ' bits 8-11 and 25-15=10 in bits 20-27, giving 15+10=25.
            Assert.Equal(CLng(info("cpu family")), ((low >> 8) And 15) + ((low >> 20) And 255))
            ' For model 158 (0x9E), bits 4-7 hold E and bits 16-19 hold 9, and 14+(9<<4) gives
            ' 158.
            Assert.Equal(CLng(info("model")), ((low >> 4) And 15) + (((low >> 16) And 15) << 4))
            Assert.Equal(CLng(info("stepping")), low And 15)
        Else
            ' On Arm the part number occupies the twelve bits from bit 4 of the MIDR value.
            Assert.Equal(Convert.ToInt64(info("CPU part"), 16), (low >> 4) And &HFFF)
        End If
    End Sub

    <Fact>
    Public Sub GetMotherBoardIDIsThisMachines()
        ' The test uses the same file fallback as the stub, so it passes on whichever file this
        ' machine has.
        Dim serialFile As String = If(IO.File.Exists("/sys/class/dmi/id/board_serial"), "/sys/class/dmi/id/board_serial", "/etc/machine-id")
        Assert.Equal(IO.File.ReadAllText(serialFile).Trim(), T.GetMotherBoardID())
    End Sub

End Class
