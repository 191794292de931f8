Imports System.Net
Imports System.IO
Imports System.IO.Path
Imports System.Threading
Imports System.Linq
Imports Microsoft.VisualBasic.FileIO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Management
''' <summary>
''' Groups independent shared helpers for several jobs: reading and editing XML by XPath, sending
''' HTTP GET and POST requests, reading hardware identifiers through WMI, expanding random text
''' alternatives, and encrypting strings with a passphrase. The methods share no state, and each
''' call builds its own document, request or cipher object. Most methods catch failures and return a
''' message or an empty value instead of throwing. Callers must therefore inspect the returned
''' string to tell success from failure. The two nested classes carry XML results out of
''' GetXmlValues and XPath edits into XmlChangeValue.
''' </summary>
Public Class TurboTools

    ''' <summary>
    ''' Holds the text and attributes of one matched child element; AttributeCollection stays
    ''' Nothing only in the placeholder returned when nothing matches.
    ''' </summary>
    Public Class XmlResult
        Public InnerText As String = ""
        Public AttributeCollection As XmlAttributeCollection
    End Class

    ''' <summary>
    ''' Pairs an XPath expression with the text that XmlChangeValue writes into the first node it
    ''' selects.
    ''' </summary>
    Public Class XMLPathValue
        Public XMLPath As String = ""
        Public Value As String = ""
    End Class

    ''' <summary>
    ''' Selects nodes by NodesXpath, then collects each direct child whose Name equals childNode, in
    ''' document order. It never returns an empty array: no match, a bad XPath or any exception all
    ''' yield one placeholder with empty InnerText and Nothing attributes. Testing
    ''' AttributeCollection for Nothing tells the placeholder apart from a real empty element.
    ''' </summary>
    Shared Function GetXmlValues(m_xmld As XmlDocument, NodesXpath As String, childNode As String) As XmlResult()
        Dim result() As XmlResult = Nothing
        Dim resultlst As New List(Of XmlResult)
        Dim ResultOne As New XmlResult
        ResultOne.InnerText = ""
        ResultOne.AttributeCollection = Nothing
        Try
            Dim m_XNodes As XmlNodeList = m_xmld.SelectNodes(NodesXpath)
            For Each m_XNode As XmlNode In m_XNodes
                ' Only direct children are scanned, and Name is the qualified name, so 'ns:item'
                ' does not match a childNode of 'item'.
                For i As Integer = 0 To m_XNode.ChildNodes.Count - 1
                    If m_XNode.ChildNodes.Item(i).Name = childNode Then
                        Dim res As New XmlResult
                        res.InnerText = m_XNode.ChildNodes.Item(i).InnerText
                        res.AttributeCollection = m_XNode.ChildNodes.Item(i).Attributes
                        resultlst.Add(res)
                    End If
                Next
            Next
            If IsArray(resultlst.ToArray) = True Then
                ' An empty list falls back to the placeholder rather than returning an empty
                ' array.
                If resultlst.Count > 0 Then
                    result = resultlst.ToArray
                Else
                    Return {ResultOne}
                End If
            Else
                Return {ResultOne}
            End If
        Catch ex As Exception
            Return {ResultOne}
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Loads the file, sets the text of the first node matched by each XPath, and saves back to the
    ''' same path. Paths matching nothing are skipped silently. Entries apply in order, so two
    ''' entries for one node leave the last value. Load, XPath and save errors reach the caller,
    ''' unlike in the other helpers.
    ''' </summary>
    Shared Sub XmlChangeValue(xmlFile As String, XMLPath_NewValue As XMLPathValue())
        Dim xmlDoc As New XmlDocument
        ' With no resolver, external DTDs and entities are not fetched while loading.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(xmlFile)
        For Each xmlpathInst As XMLPathValue In XMLPath_NewValue
            Dim n As XmlNode = xmlDoc.SelectSingleNode(xmlpathInst.XMLPath)
            If Not n Is Nothing Then
                ' Setting InnerText replaces all content of the node, including child elements,
                ' with a single text node.
                n.InnerText = xmlpathInst.Value
            End If
        Next
        xmlDoc.Save(xmlFile)
    End Sub

    ''' <summary>
    ''' Uses no proxy and a 10000 ms timeout.
    ''' </summary>
    Shared Function GetSource(URL As String) As String
        Return GetSource(URL, Nothing, 10000)
    End Function

    Shared Function GetSource(URL As String, Proxy As String) As String
        Return GetSource(URL, Proxy, 10000)
    End Function

    ''' <summary>
    ''' Returns the response body, the body of an HTTP error response, or an exception message, so
    ''' the caller always gets a string.
    ''' </summary>
    Shared Function GetSource(URL As String, Proxy As String, Timeout As Integer) As String
        If URL = "" Then
            Return "Error: Empty URL"
        End If
        Dim str As String = ""
        Try
            Dim request As HttpWebRequest = Net.HttpWebRequest.Create(URL)
            ' Proxy takes the form 'host:port' or 'host:port:user:password', and values of four
            ' characters or fewer are ignored. 'proxy1:8080:bob:pw' yields host proxy1, port 8080
            ' and those credentials. A non-numeric port makes CInt throw, and that message is
            ' returned.
            If Not IsNothing(Proxy) AndAlso Proxy.Length > 4 Then
                Dim proxyparts() As String = Proxy.Split(":")
                If proxyparts.Length > 1 Then
                    Dim myProxy As New WebProxy(proxyparts(0).Trim, CInt(proxyparts(1).Trim))
                    If proxyparts.Length > 3 Then
                        myProxy.Credentials = New NetworkCredential(proxyparts(2).Trim, proxyparts(3).Trim)
                    End If
                    request.Proxy = myProxy
                End If
            End If
            request.UserAgent = "Mozilla/1.22 (compatible; MSIE 2.0; Windows 95)"
            ' The one Timeout value in milliseconds governs the response wait, stream reads and
            ' writes.
            request.Timeout = Timeout
            request.Method = "GET"
            request.ReadWriteTimeout = Timeout
            request.KeepAlive = True
            request.AllowAutoRedirect = True
            request.ServicePoint.Expect100Continue = True
            request.Accept = "*/*, text/html, application/xhtml+xml"
            request.Headers.Add("Accept-Language", "en-US")
            Using response As HttpWebResponse = request.GetResponse
                Using stream As Stream = response.GetResponseStream
                    stream.ReadTimeout = Timeout
                    ' With no explicit encoding the reader honours a byte order mark and otherwise
                    ' assumes UTF-8.
                    Dim sr As New IO.StreamReader(stream)
                    str = sr.ReadToEnd
                End Using
            End Using

        Catch ex As WebException
            ' A WebException for a status such as 404 or 500 still carries the server's response,
            ' so its body is returned as if the call had succeeded. For timeouts or
            ' name-resolution failures ex.Response is Nothing, the stream access fails, and that
            ' null-reference message is returned instead of the original one.
            Try
                Using wr As HttpWebResponse = ex.Response
                    Using strem As Stream = wr.GetResponseStream
                        strem.ReadTimeout = Timeout
                        Dim sr As New IO.StreamReader(strem, Encoding.UTF8)
                        str = sr.ReadToEnd
                    End Using
                End Using
            Catch ex2 As Exception
                str = ex2.Message
            End Try

        Catch ex As Exception
            str = ex.Message
        End Try
        Return str
    End Function

    ''' <summary>
    ''' Returns the processorId of the last Win32_Processor instance enumerated. Any failure keeps
    ''' the value read so far, which is empty if none was read.
    ''' </summary>
    Shared Function GetProcessorId() As String
        Dim result As String = ""
        Try
            Dim mc As New SelectQuery("Win32_processor")
            Dim ms As New ManagementObjectSearcher(mc)
            For Each mo As ManagementObject In ms.Get
                result = mo("processorId").ToString()
            Next
        Catch ex As Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the SerialNumber of the last Win32_BaseBoard instance, and follows the same failure
    ''' rule as GetProcessorId.
    ''' </summary>
    Shared Function GetMotherBoardID() As String
        Dim result As String = ""
        Try
            Dim mc As New SelectQuery("Win32_BaseBoard")
            Dim ms As New ManagementObjectSearcher(mc)
            For Each mo As ManagementObject In ms.Get
                result = mo("SerialNumber").ToString()
            Next
        Catch ex As Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Expands brace groups like '{a|b|c}' by picking one alternative at random. The pattern
    ''' matches only innermost groups, so nesting resolves from the inside over repeated passes. For
    ''' example, '{x{1|2}|y}' becomes '{x1|y}' or '{x2|y}' and then one of those two options.
    ''' </summary>
    Shared Function SpinText(ByVal source As String) As String
        Dim options As New Regex("\{(?<values>[^\{\}]*)\}")
        ' Seeded from the current second, so calls within the same second make the same choices
        ' for the same input.
        Dim r As New Random(Now.Second)
        While options.IsMatch(source)
            source = options.Replace(source, Function(m)
                                                 ' An empty group '{}' splits into one empty string
                                                 ' and disappears, while an unmatched brace never
                                                 ' matches and stays in the output.
                                                 Dim values() As String = m.Groups("values").Value.Split("|")
                                                 Return values(r.Next(values.Length))
                                             End Function)
        End While
        Return source
    End Function

    ''' <summary>
    ''' Sends the fields as multipart/form-data without configuring a proxy. Returns the response
    ''' body, an error-response body or an exception message.
    ''' </summary>
    Shared Function PostNoProxies(URL As String, Form_Data As Specialized.NameValueCollection) As String
        Try
            If URL = "" Then
                Return "Error: Empty URL"
            End If
            ' The boundary is a run of dashes followed by the current tick count in hexadecimal.
            Dim boundary As String = "---------------------------" + DateTime.Now.Ticks.ToString("x")
            Dim newLine As String = System.Environment.NewLine
            ' Each part is preceded by a newline, two dashes and the boundary, using
            ' Environment.NewLine as the line separator.
            Dim boundaryBytes As Byte() = Encoding.ASCII.GetBytes(newLine + "--" + boundary + newLine)
            Dim HTTPRequest As HttpWebRequest = HttpWebRequest.Create(URL)
            HTTPRequest.ContentType = "multipart/form-data; boundary=" & boundary
            HTTPRequest.Method = "POST"
            HTTPRequest.KeepAlive = True
            HTTPRequest.Timeout = 60000
            HTTPRequest.ReadWriteTimeout = 60000
            HTTPRequest.Accept = "*/*"
            HTTPRequest.Headers.Add("Accept-Language", "en-US")

            Using requestStream As Stream = HTTPRequest.GetRequestStream
                requestStream.ReadTimeout = 60000
                requestStream.WriteTimeout = 60000
                Dim formDataTemplate As String = "Content-Disposition: form-data; name=""{0}""{1}{1}{2}"
                For Each key As String In Form_Data.Keys
                    requestStream.Write(boundaryBytes, 0, boundaryBytes.Length)
                    ' Field 'name' with value 'Al' becomes the Content-Disposition header, two
                    ' newlines, then 'Al'. Part text is UTF-8 while boundaries are ASCII. A key
                    ' holding several values is sent once, with its values joined by commas.
                    Dim formItem As String = String.Format(formDataTemplate, key, newLine, Form_Data(key))
                    Dim formItemBytes As Byte() = Encoding.UTF8.GetBytes(formItem)
                    requestStream.Write(formItemBytes, 0, formItemBytes.Length)
                Next key
                ' The closing boundary adds two trailing dashes to mark the end of the multipart
                ' body.
                Dim trailer As Byte() = Encoding.ASCII.GetBytes(newLine & "--" & boundary & "--" & newLine)
                requestStream.Write(trailer, 0, trailer.Length)
            End Using
            Dim webResp As HttpWebResponse = Nothing
            Dim resultstr As String = ""
            Try
                webResp = CType(HTTPRequest.GetResponse(), HttpWebResponse)
                Dim headers As New Text.StringBuilder
                For i As Integer = 0 To webResp.Headers.Count - 1
                    Dim headerName As String = webResp.Headers.GetKey(i)
                    Dim headerValues = webResp.Headers.GetValues(i)
                    For Each headerIterator In headerValues
                        headers.AppendLine(headerName & ": " & headerIterator)
                    Next
                Next
                Using stream As Stream = webResp.GetResponseStream
                    Dim reader As New StreamReader(stream, System.Text.Encoding.UTF8)
                    resultstr = reader.ReadToEnd
                End Using
            Catch wex As WebException
                ' As in GetSource, an HTTP error status still yields the server's body; with no
                ' response, the null access fails and its message is returned.
                Try
                    Dim respStream2 As Stream = wex.Response.GetResponseStream
                    Using respStream2
                        Dim reader2 As New StreamReader(respStream2, System.Text.Encoding.UTF8)
                        resultstr = reader2.ReadToEnd()
                    End Using
                Catch ex2 As Exception
                    resultstr = ex2.Message
                End Try
            Catch ex As Exception
                resultstr = ex.Message
                If Not webResp Is Nothing Then
                    Using readerr2 As New StreamReader(webResp.GetResponseStream)
                        resultstr = readerr2.ReadToEnd()
                    End Using
                    webResp.Close()
                End If
            Finally
                HTTPRequest = Nothing
            End Try
            Return resultstr
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Posts an already URL-encoded string such as 'a=1&amp;b=x%20y' with a 20-second timeout, so
    ''' the caller must do the encoding. Any failure, including an HTTP error status, returns the
    ''' exception message rather than the server's body.
    ''' </summary>
    Shared Function PostNoProxies(URL As String, URLEncoded As String) As String
        Dim str As String = ""
        Try
            Dim myHttpWebRequest As HttpWebRequest = DirectCast(WebRequest.Create(URL), HttpWebRequest)
            myHttpWebRequest.UserAgent = "Mozilla/5.0 (Windows NT 6.1; WOW64; rv:23.0) Gecko/20130406 Firefox/23.0"
            myHttpWebRequest.Method = "POST"
            Dim submitdata As Byte() = Encoding.UTF8.GetBytes(URLEncoded)
            myHttpWebRequest.ContentType = "application/x-www-form-urlencoded"
            myHttpWebRequest.KeepAlive = True
            myHttpWebRequest.Timeout = 20000
            myHttpWebRequest.ReadWriteTimeout = 20000
            ' ContentLength must equal the UTF-8 byte count, not the character count, or
            ' multi-byte characters would make the request fail.
            myHttpWebRequest.ContentLength = submitdata.Length
            Using requestStream As Stream = myHttpWebRequest.GetRequestStream
                requestStream.Write(submitdata, 0, submitdata.Length)
            End Using

            Using myHttpWebResponse As WebResponse = myHttpWebRequest.GetResponse
                Dim responseStream As Stream = myHttpWebResponse.GetResponseStream
                Dim myStreamReader As StreamReader = New StreamReader(responseStream)
                str = myStreamReader.ReadToEnd
                myStreamReader.Close()
            End Using
            Return str
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Encrypts UTF-8 text under a 32-byte key derived from the MD5 hash of pass and returns
    ''' Base64. On error the exception message is returned in place of ciphertext. AES_Decrypt
    ''' derives the key identically in order to reverse it.
    ''' </summary>
    Public Shared Function AES_Encrypt(ByVal input As String, ByVal pass As String) As String
        Dim AES As New RijndaelManaged
        Dim Output As String
        Dim md5 As New MD5CryptoServiceProvider
        Try
            Dim key As Byte() = New Byte(31) {}
            Dim tempKey As Byte() = md5.ComputeHash(Encoding.UTF8.GetBytes(pass))
            ' The second copy starts at index 15 and overwrites byte 15. For hash bytes h0..h15
            ' the key becomes h0..h14, then h0..h15, then a final zero byte.
            Array.Copy(tempKey, 0, key, 0, 16)
            Array.Copy(tempKey, 0, key, 15, 16)
            AES.Key = key
            ' ECB needs no IV, so the same input and password always give the same output.
            AES.Mode = CipherMode.ECB
            Dim encryptor As ICryptoTransform = AES.CreateEncryptor
            Dim Buffer As Byte() = Encoding.UTF8.GetBytes(input)
            Output = Convert.ToBase64String(encryptor.TransformFinalBlock(Buffer, 0, Buffer.Length))
        Catch Ex As Exception
            Output = Ex.Message
        End Try
        Return Output
    End Function

    ''' <summary>
    ''' Reverses AES_Encrypt. Malformed Base64 or a wrong password usually raises a format or
    ''' padding exception, whose message is returned as though it were plaintext.
    ''' </summary>
    Public Shared Function AES_Decrypt(ByVal input As String, ByVal pass As String) As String
        Dim AES As New RijndaelManaged
        Dim Output As String
        Dim md5 As New MD5CryptoServiceProvider
        Try
            Dim key As Byte() = New Byte(31) {}
            Dim tempKey As Byte() = md5.ComputeHash(Encoding.UTF8.GetBytes(pass))
            Array.Copy(tempKey, 0, key, 0, 16)
            Array.Copy(tempKey, 0, key, 15, 16)
            AES.Key = key
            AES.Mode = CipherMode.ECB
            Dim decryptor As ICryptoTransform = AES.CreateDecryptor
            Dim Buffer As Byte() = System.Convert.FromBase64String(input)
            Output = Encoding.UTF8.GetString(decryptor.TransformFinalBlock(Buffer, 0, Buffer.Length))
        Catch Ex As Exception
            Output = Ex.Message
        End Try
        Return Output
    End Function

    ''' <summary>
    ''' Removes every CR and LF anywhere in the string, not only at the ends, then trims, so 'a'
    ''' &amp; vbCrLf &amp; 'b ' becomes 'ab'. A Nothing argument throws.
    ''' </summary>
    Shared Function SafeString(str As String) As String
        Return str.Replace(vbCr, "").Replace(vbLf, "").Trim()
    End Function

End Class
