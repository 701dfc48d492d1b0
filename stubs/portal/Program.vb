' Stand-in for the maker's web portal, which cannot be had here: for tests and tries on this
' machine only. It serves HTTPS on 127.0.0.1 with a fresh self-signed certificate for localhost,
' trusted for Mono, and answers only the calls the client makes: GET /api/health,
' POST /api/Auth/machineLogin and POST /api/PriceLists/fileDownloaded.
'
' Usage: mono Portal.exe <port> [record file]
' Each recorded download is a line "<MachineName><TAB><filename>", appended to the record file or
' else printed on standard output. Once ready it prints "Portal listening on https://localhost:<port>".
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

Module Program
    Private _certificate As X509Certificate2
    Private _recordPath As String
    ' Issued token -> machine name and machine id.
    Private ReadOnly _tokens As New ConcurrentDictionary(Of String, String())
    Private ReadOnly _recordLock As New Object

    Function Main(args As String()) As Integer
        Dim port As Integer
        If args.Length < 1 OrElse Not Integer.TryParse(args(0), port) Then
            Console.Error.WriteLine("Usage: mono Portal.exe <port> [record file]")
            Return 2
        End If
        If args.Length > 1 Then _recordPath = args(1)

        _certificate = MakeTrustedCertificate()
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine($"Portal listening on https://localhost:{port}")
        Console.Out.Flush()

        Do
            Dim client = listener.AcceptTcpClient()
            ThreadPool.QueueUserWorkItem(Sub() Serve(client))
        Loop
    End Function

    ''' <summary>
    ''' Makes a self-signed certificate for localhost and 127.0.0.1 in a new temp folder and adds it to
    ''' the current user's Mono trust with cert-sync --user, which writes both of Mono's user stores:
    ''' the X509Store "Trust" and ~/.config/.mono/new-certs, the one read by Mono's default TLS (BTLS).
    ''' cert-sync also drops an earlier certificate of the same subject, and BTLS files certificates by
    ''' subject hash, so that would delete the new file too: each subject carries an O of its own
    ''' beside CN=localhost. Earlier certificates stay trusted until they expire, their keys deleted.
    ''' </summary>
    Private Function MakeTrustedCertificate() As X509Certificate2
        Dim id = Guid.NewGuid().ToString("N")
        Dim folder = Path.Combine(Path.GetTempPath(), "portal-" & id)
        Directory.CreateDirectory(folder)
        Dim certPem = Path.Combine(folder, "cert.pem")
        Dim keyPem = Path.Combine(folder, "key.pem")
        Dim pfx = Path.Combine(folder, "cert.pfx")
        Run("openssl", $"req -x509 -newkey rsa:2048 -nodes -days 2 -subj /CN=localhost/O=portal-{id} -addext subjectAltName=DNS:localhost,IP:127.0.0.1 -keyout ""{keyPem}"" -out ""{certPem}""")
        ' Mono reads only the older PKCS#12 ciphers, not the AES default of OpenSSL 3.
        Run("openssl", $"pkcs12 -export -in ""{certPem}"" -inkey ""{keyPem}"" -out ""{pfx}"" -passout pass:portal -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1")
        Run("cert-sync", $"--quiet --user ""{certPem}""")
        Dim certificate As New X509Certificate2(pfx, "portal")
        Directory.Delete(folder, True)
        Return certificate
    End Function

    Private Sub Run(program As String, arguments As String)
        Dim info As New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using child = Process.Start(info)
            Dim errorText = child.StandardError.ReadToEndAsync()
            Dim outputText = child.StandardOutput.ReadToEnd()
            child.WaitForExit()
            If child.ExitCode <> 0 Then
                Throw New ApplicationException($"{program} {arguments} failed: {outputText}{errorText.Result}")
            End If
        End Using
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            client.ReceiveTimeout = 30000
            Using ssl As New SslStream(client.GetStream(), False)
                ssl.AuthenticateAsServer(_certificate, False, SslProtocols.Tls12, False)

                ' Headers up to the blank line, then exactly Content-Length body bytes.
                Dim head As New List(Of Byte)
                Do Until head.Count >= 4 AndAlso head(head.Count - 4) = 13 AndAlso head(head.Count - 3) = 10 AndAlso head(head.Count - 2) = 13 AndAlso head(head.Count - 1) = 10
                    Dim b = ssl.ReadByte()
                    If b < 0 OrElse head.Count > 65536 Then Return
                    head.Add(CByte(b))
                Loop
                Dim lines = Encoding.ASCII.GetString(head.ToArray()).Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim requestLine = lines(0).Split(" "c)
                Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each line In lines.Skip(1)
                    Dim colon = line.IndexOf(":"c)
                    If colon > 0 Then headers(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
                Next
                Dim length = If(headers.ContainsKey("Content-Length"), Integer.Parse(headers("Content-Length")), 0)
                Dim body(length - 1) As Byte
                Dim read = 0
                Do While read < length
                    Dim count = ssl.Read(body, read, length - read)
                    If count = 0 Then Return
                    read += count
                Loop

                Dim target = requestLine(1)
                Dim query = ""
                If target.Contains("?") Then
                    query = target.Substring(target.IndexOf("?"c) + 1)
                    target = target.Substring(0, target.IndexOf("?"c))
                End If
                Dim status As Integer
                Dim reply As String = ""
                Answer(requestLine(0), target, ParseForm(query), headers, ParseForm(Encoding.UTF8.GetString(body)), status, reply)

                Dim reason = If(status = 200, "OK", If(status = 401, "Unauthorized", "Not Found"))
                Dim content = Encoding.UTF8.GetBytes(reply)
                Dim response = Encoding.ASCII.GetBytes($"HTTP/1.1 {status} {reason}{vbCrLf}Content-Type: application/json; charset=utf-8{vbCrLf}Content-Length: {content.Length}{vbCrLf}Connection: close{vbCrLf}{vbCrLf}")
                ssl.Write(response)
                ssl.Write(content)
                ssl.Flush()
            End Using
        Catch ex As Exception
            Console.Error.WriteLine($"Portal: request failed: {ex.Message}")
        Finally
            client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Does the work of one request and gives its status and JSON body.
    ''' </summary>
    Private Sub Answer(method As String, target As String, query As Dictionary(Of String, String), headers As Dictionary(Of String, String), form As Dictionary(Of String, String), ByRef status As Integer, ByRef body As String)
        status = 401
        If method = "GET" AndAlso target = "/api/health" Then
            status = 200
            body = "{""status"":""ok""}"
        ElseIf method = "POST" AndAlso target = "/api/Auth/machineLogin" Then
            Dim pwd = If(form.ContainsKey("PWD"), form("PWD"), "")
            Dim machineName = If(form.ContainsKey("MachineName"), form("MachineName"), "")
            Dim machineId = If(form.ContainsKey("MachineId"), form("MachineId"), "")
            If pwd.Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.None).Length >= 6 AndAlso machineName <> "" Then
                Dim token = Guid.NewGuid().ToString("N")
                _tokens(token) = {machineName, machineId}
                status = 200
                body = $"{{""accessToken"":""{token}""}}"
            End If
        ElseIf method = "POST" AndAlso target = "/api/PriceLists/fileDownloaded" Then
            Dim authorization = If(headers.ContainsKey("Authorization"), headers("Authorization"), "")
            Dim machine As String() = Nothing
            If authorization.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) AndAlso _tokens.TryGetValue(authorization.Substring(7).Trim(), machine) Then
                Dim fileName = If(query.ContainsKey("filename"), query("filename"), "")
                Record($"{machine(0)}{vbTab}{fileName}")
                status = 200
                body = $"{{""filename"":""{Json(fileName)}"",""machineName"":""{Json(machine(0))}""}}"
            End If
        Else
            status = 404
        End If
    End Sub

    Private Sub Record(line As String)
        SyncLock _recordLock
            If _recordPath Is Nothing Then
                Console.WriteLine(line)
                Console.Out.Flush()
            Else
                File.AppendAllText(_recordPath, line & vbLf)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads name=value pairs joined by &amp;, url-decoded (+ is a space), as forms and query strings are.
    ''' </summary>
    Private Function ParseForm(text As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each pair In text.Split("&"c)
            If pair = "" Then Continue For
            Dim parts = pair.Split({"="c}, 2)
            result(WebUtility.UrlDecode(parts(0))) = If(parts.Length > 1, WebUtility.UrlDecode(parts(1)), "")
        Next
        Return result
    End Function

    Private Function Json(text As String) As String
        Return text.Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t")
    End Function
End Module
