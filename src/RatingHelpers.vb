' Shared helpers for building and sending carrier rating requests. They cover date and digit
' formatting, regex checks and extraction for postal codes and e-mail addresses, XML escaping and
' scrubbing, and three senders for USPS, UPS and DHL. Each sender takes a TransactionResult whose
' buffer already holds the request, applies the module-wide timeout and, when enabled, the proxy
' from Connection, then loads the reply text into the transaction's XMLResponse. A sender does
' nothing if the transaction is already in error, and on any failure it sets the error and leaves
' an empty XML document, so the caller can make several calls and check once at the end.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Module RatingHelpers

#Region " Member Variables "

    ''' <summary>
    ''' Not anchored at the end, so "12345-6789" passes IsZip5 and ExtractZip5 returns "12345",
    ''' while the same input also passes IsZipPlus4.
    ''' </summary>
    Private Const Zip5Pattern As String = "^(\d{5})(?x)"               ' sees a 5-digit zip being present at beginning of entry
    ''' <summary>
    ''' This pattern and the ZipPlus4, Zip9 and Zip10 patterns are anchored at both ends, so the
    ''' whole input must be exactly that shape; "1234" matches here but " 1234" or "12345" does not.
    ''' </summary>
    Private Const Zip4Pattern As String = "^(\d{4})(?x)$"
    Private Const ZipPlus4Pattern As String = "^(\d{5})-(\d{4})(?x)$"
    Private Const Zip9Pattern As String = "^(\d{9})(?x)$"
    ''' <summary>
    ''' Unanchored, so it finds an address anywhere inside longer text; the classes are upper-case
    ''' only, and lower-case input matches because IsEmail and ExtractEmail both pass IgnoreCase.
    ''' </summary>
    Private Const EmailPattern As String = "[A-Z0-9._%-]+@[A-Z0-9._%-]+\.[A-Z]{2,4}"          ' email variable (for validation)
    Private Const Zip10Pattern As String = "^(\d{10})(?x)$"

    ''' <summary>
    ''' One module-wide proxy configuration read by all three senders each time they run, so a
    ''' change applies to the next request made.
    ''' </summary>
    Friend Connection As New ProxySettings

    ''' <summary>
    ''' Applied to each request's Timeout; 60000 ms is 60 seconds.
    ''' </summary>
    Friend TimeoutMilliseconds As Integer = 60000

#End Region

#Region " Formatting Functions "

    ''' <summary>
    ''' Two-digit month followed by four-digit year, giving six characters.
    ''' </summary>
    Friend Function FormatMonthYear(ByVal value As DateTime) As String
        If IsNothing(value) Then
            Return ""
        End If
        Return Format(value, "MMyyyy")
    End Function

    ''' <summary>
    ''' Four-digit year, month and day with no separators, giving eight characters that sort as text
    ''' in date order.
    ''' </summary>
    Friend Function FormatCompactDate(ByVal value As DateTime) As String
        If IsNothing(value) Then
            Return ""
        End If
        Return Format(value, "yyyyMMdd")
    End Function

    ''' <summary>
    ''' Keeps only digit characters in their order, so "(555) 123-4567" gives "5551234567"; Nothing
    ''' or a string without digits gives "". Char.IsDigit also accepts non-ASCII decimal digits.
    ''' </summary>
    Friend Function ExtractDigits(ByVal value As String) As String
        Dim digits As String = ""
        If IsNothing(value) Then
            Return digits
        End If
        For i As Integer = 0 To value.Length - 1
            If Char.IsDigit(value(i)) Then
                digits &= value(i)
            End If
        Next
        Return digits
    End Function

#End Region

#Region " Validation Properties "

    ''' <summary>
    ''' These parameterized read-only properties pass the input straight to Regex, which throws
    ''' ArgumentNullException for Nothing.
    ''' </summary>
    Friend ReadOnly Property IsZip10(ByVal input As String) As Boolean
        Get
            Return Regex.IsMatch(input, Zip10Pattern)
        End Get
    End Property

    ''' <summary>
    ''' Returns only the first address found, or "" when nothing matches.
    ''' </summary>
    Friend ReadOnly Property ExtractEmail(ByVal input As String) As String
        Get
            Return Regex.Match(input, EmailPattern, RegexOptions.IgnoreCase).ToString()
        End Get
    End Property

    Friend ReadOnly Property IsEmail(ByVal input As String) As Boolean
        Get
            Return Regex.IsMatch(input, EmailPattern, RegexOptions.IgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' Because the pattern is anchored, the result is either the whole input or "".
    ''' </summary>
    Friend ReadOnly Property ExtractZip9(ByVal input As String) As String
        Get
            Return Regex.Match(input, Zip9Pattern).ToString()
        End Get
    End Property

    Friend ReadOnly Property IsZip9(ByVal input As String) As Boolean
        Get
            Return Regex.IsMatch(input, Zip9Pattern)
        End Get
    End Property

    Friend ReadOnly Property ExtractZipPlus4(ByVal input As String) As String
        Get
            Return Regex.Match(input, ZipPlus4Pattern).ToString()
        End Get
    End Property

    Friend ReadOnly Property IsZipPlus4(ByVal input As String) As Boolean
        Get
            Return Regex.IsMatch(input, ZipPlus4Pattern)
        End Get
    End Property

    Friend ReadOnly Property IsZip5(ByVal input As String) As Boolean
        Get
            Return Regex.IsMatch(input, Zip5Pattern)
        End Get
    End Property

    Friend ReadOnly Property ExtractZip5(ByVal input As String) As String
        Get
            Return Regex.Match(input, Zip5Pattern).ToString()
        End Get
    End Property

    Friend ReadOnly Property ExtractZip4(ByVal input As String) As String
        Get
            Return Regex.Match(input, Zip4Pattern).ToString()
        End Get
    End Property

    Friend ReadOnly Property IsZip4(ByVal input As String) As Boolean
        Get
            Return Regex.IsMatch(input, Zip4Pattern)
        End Get
    End Property

#End Region

#Region " Communication Functions "

    ''' <summary>
    ''' Sends the request as a plain GET, since the method is never set, and parses the reply into
    ''' transaction.XMLResponse.
    ''' </summary>
    Friend Sub GetUspsResponse(ByVal transaction As TransactionResult)
        If Not transaction.IsError Then
            Try
                Dim credentials As NetworkCredential
                ' The buffer's text is used as the whole request URL, so all request data must
                ' already be encoded into it.
                Dim request As WebRequest = WebRequest.Create(transaction.Buffer.ToString())
                request.Timeout = TimeoutMilliseconds
                Dim proxy As WebProxy
                ' Proxy credentials include the domain only when one is configured.
                If Connection.ProxyEnabled Then
                    If Connection.ProxyDomain <> "" Then
                        credentials = New NetworkCredential(Connection.ProxyID, Connection.ProxyPassword, Connection.ProxyDomain)
                    Else
                        credentials = New NetworkCredential(Connection.ProxyID, Connection.ProxyPassword)
                    End If
                    ' A port of 0 means the address is passed to WebProxy as given.
                    If Connection.ProxyPort <> 0 Then
                        proxy = New WebProxy(Connection.ProxyAddress, Connection.ProxyPort)
                    Else
                        proxy = New WebProxy(Connection.ProxyAddress)
                    End If
                    proxy.Credentials = credentials
                    request.Proxy = proxy
                End If
                ' LoadXml replaces the document's content; a reply that is not well-formed XML
                ' throws here and is reported like a network failure.
                Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                    transaction.XMLResponse.LoadXml(reader.ReadToEnd())
                End Using
            Catch ex As Exception
                ' Any failure, including a timeout or bad XML, ends here; replacing XMLResponse
                ' with a new empty document stops callers from reading partial content.
                transaction.IsError = True
                transaction.TransactionErrorMessage = "ERROR COMMUNICATING WITH USPS"
                transaction.XMLResponse = New XmlDocument()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same proxy and error handling as GetUspsResponse, but posts the buffer text as the request
    ''' body to the given URL.
    ''' </summary>
    Friend Sub PostUpsRequest(ByVal transaction As TransactionResult, ByVal url As String)
        If Not transaction.IsError Then
            Try
                Dim credentials As NetworkCredential
                Dim request As WebRequest = WebRequest.Create(url)
                request.Timeout = TimeoutMilliseconds
                request.Method = "POST"
                ' The length is the UTF-8 byte count, which matches what the StreamWriter below
                ' writes by default (UTF-8, no BOM); "é" counts as 2 bytes. It must be set before
                ' GetRequestStream.
                request.ContentLength = Encoding.UTF8.GetByteCount(transaction.Buffer.ToString())
                request.ContentType = "application/x-www-form-urlencoded"
                Dim writer As StreamWriter
                Dim proxy As WebProxy
                If Connection.ProxyEnabled Then
                    If Connection.ProxyDomain <> "" Then
                        credentials = New NetworkCredential(Connection.ProxyID, Connection.ProxyPassword, Connection.ProxyDomain)
                    Else
                        credentials = New NetworkCredential(Connection.ProxyID, Connection.ProxyPassword)
                    End If
                    If Connection.ProxyPort <> 0 Then
                        proxy = New WebProxy(Connection.ProxyAddress, Connection.ProxyPort)
                    Else
                        proxy = New WebProxy(Connection.ProxyAddress)
                    End If
                    proxy.Credentials = credentials
                    request.Proxy = proxy
                End If
                ' The proxy and headers are all set before the request stream is opened; Close
                ' must come before GetResponse so the body is flushed and complete.
                writer = New StreamWriter(request.GetRequestStream())
                writer.Write(transaction.Buffer.ToString())
                writer.Close()
                Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                    transaction.XMLResponse.LoadXml(reader.ReadToEnd())
                End Using
            Catch ex As Exception
                transaction.IsError = True
                transaction.TransactionErrorMessage = "ERROR COMMUNICATING WITH UPS"
                transaction.XMLResponse = New XmlDocument()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Identical sequence to PostUpsRequest; only the error message differs.
    ''' </summary>
    Friend Sub PostDhlRequest(ByVal transaction As TransactionResult, ByVal url As String)
        If Not transaction.IsError Then
            Try
                Dim credentials As NetworkCredential
                Dim request As WebRequest = WebRequest.Create(url)
                request.Timeout = TimeoutMilliseconds
                request.Method = "POST"
                request.ContentLength = Encoding.UTF8.GetByteCount(transaction.Buffer.ToString())
                request.ContentType = "application/x-www-form-urlencoded"
                Dim writer As StreamWriter
                Dim proxy As WebProxy
                If Connection.ProxyEnabled Then
                    If Connection.ProxyDomain <> "" Then
                        credentials = New NetworkCredential(Connection.ProxyID, Connection.ProxyPassword, Connection.ProxyDomain)
                    Else
                        credentials = New NetworkCredential(Connection.ProxyID, Connection.ProxyPassword)
                    End If
                    If Connection.ProxyPort <> 0 Then
                        proxy = New WebProxy(Connection.ProxyAddress, Connection.ProxyPort)
                    Else
                        proxy = New WebProxy(Connection.ProxyAddress)
                    End If
                    proxy.Credentials = credentials
                    request.Proxy = proxy
                End If
                writer = New StreamWriter(request.GetRequestStream())
                writer.Write(transaction.Buffer.ToString())
                writer.Close()
                Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                    transaction.XMLResponse.LoadXml(reader.ReadToEnd())
                End Using
            Catch ex As Exception
                transaction.IsError = True
                transaction.TransactionErrorMessage = "ERROR COMMUNICATING WITH DHL"
                transaction.XMLResponse = New XmlDocument()
            End Try
        End If
    End Sub

#End Region

#Region " Utility Functions "

    ''' <summary>
    ''' Gets the assembly version.  Can be used for informational purposes on things like about dialogs.
    ''' </summary>
    ''' <returns>A string denoting the major and minor version of the assembly</returns>
    Friend Function GetAssemblyVersion() As String
        ' Reads the file's product version, not the assembly version attribute, and joins only its
        ' major and minor parts with a dot.
        Return FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location()).ProductMajorPart.ToString() & "." & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location()).ProductMinorPart.ToString()
    End Function

    ''' <summary>
    ''' Only these five named entities are decoded; numeric character references are left as they
    ''' are.
    ''' </summary>
    Friend Function UnescapeXml(ByVal value As String) As String
        If IsNothing(value) Then
            Return ""
        End If
        value = value.Replace("&lt;", "<")
        value = value.Replace("&gt;", ">")
        value = value.Replace("&apos;", "'")
        value = value.Replace("&quot;", """")
        ' Decoding &amp; last keeps double-escaped text one level deep: "&amp;lt;" becomes "&lt;",
        ' not "<".
        value = value.Replace("&amp;", "&")
        Return value
    End Function

    ''' <summary>
    ''' Changes the caller's variable: &amp; becomes a space and angle brackets are removed, so
    ''' "A&amp;B &lt;x&gt;" becomes "A B x".
    ''' </summary>
    Friend Sub SanitizeText(ByRef value As String)
        If Not IsNothing(value) Then
            value = value.Replace("&", " ")
            value = value.Replace("<", "")
            value = value.Replace(">", "")
        End If
    End Sub

    ''' <summary>
    ''' Applies the same replacements as SanitizeText, changing the caller's variable in place.
    ''' </summary>
    Friend Sub ScrubMarkupChars(ByRef value As String)
        If Not IsNothing(value) Then
            value = value.Replace("&", " ")
            value = value.Replace("<", "")
            value = value.Replace(">", "")
        End If
    End Sub

    ''' <summary>
    ''' Changes the caller's variable in place and is not idempotent: a second call turns
    ''' "&amp;amp;" into "&amp;amp;amp;". UnescapeXml reverses one call.
    ''' </summary>
    Friend Sub EscapeXml(ByRef value As String)
        If Not IsNothing(value) Then
            ' & must be replaced first, or the ampersands in the entities added below would be
            ' escaped again; "a<b" becomes "a&lt;b".
            value = value.Replace("&", "&amp;")
            value = value.Replace("<", "&lt;")
            value = value.Replace(">", "&gt;")
            value = value.Replace("'", "&apos;")
            value = value.Replace("""", "&quot;")
        End If
    End Sub

#End Region

End Module
