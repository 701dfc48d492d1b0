' Talks to the portal's HTTPS API to fetch passwords, validate logins, list clients, log machines
' in and post log-event settings, choosing the host from the application settings. One shared
' HttpClient holds the user's bearer token in its default Authorization header. SetupToken fills
' that header, and the settings handler in the shared constructor clears it when credentials
' change, so the next GetPWD or SetWorkEventSettings call logs in again. The password setting
' holds DPAPI-protected Base64 text, written by EncryptString and read back by
' DecryptStringToPlain. Failures mostly surface as ApplicationException, but GetPWD returns the
' last stored password when the login cannot reach the server.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports System.Security
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports Info_Rennevan_1.FTP
Imports System.Net

Public Class PortailVALVOBEXManager
    Const PROD_HOST = "portal.example"
    Const DEV_HOST = "portal-qa.example"
    Const PROTO_HOST = "portal-prototype.example"

    Const DEV_KEYWORD = "dev"
    Const PROD_KEYWORD = "prod"

    ''' <summary>
    ''' Shared by every call so connections are reused. Its DefaultRequestHeaders.Authorization
    ''' doubles as the cached session token, where Nothing means no login has happened yet. Requests
    ''' that need a different token (machine, client or validation logins) set it on their own
    ''' HttpRequestMessage and leave the default header alone.
    ''' </summary>
    Private Shared _httpClient As New HttpClient()
    ''' <summary>
    ''' Extra entropy passed to ProtectedData in both directions. Data protected with different
    ''' bytes cannot be unprotected, and DecryptStringToPlain then returns Nothing.
    ''' </summary>
    Private Shared _entropy As Byte() = System.Text.Encoding.Unicode.GetBytes("Info-Rennevan")

    ''' <summary>
    ''' Runs once, before the class is first used. Clearing the cached header when the username or
    ''' password setting changes makes GetPWD and SetWorkEventSettings call SetupToken again with
    ''' the new values instead of reusing a token for the old account.
    ''' </summary>
    Shared Sub New()
        AddHandler My.Settings.PropertyChanged,
            Sub(sender As Object, args As System.ComponentModel.PropertyChangedEventArgs)
                If args.PropertyName = "PortailVALVOBEXUsername" OrElse args.PropertyName = "PortailVALVOBEXPassword" Then
                    _httpClient.DefaultRequestHeaders.Authorization = Nothing
                End If
                ' For the admin account only, a DataLocation change also drops the token, which
                ' for that account SetupToken exchanged for a client-specific one.
                If My.Settings.PortailVALVOBEXUsername.ToLower = "admin@portal.example" AndAlso args.PropertyName = "DataLocation" Then
                    _httpClient.DefaultRequestHeaders.Authorization = Nothing
                End If
            End Sub
    End Sub

    ''' <summary>
    ''' Shape of the JSON returned by the login endpoints; only accessToken is ever read.
    ''' </summary>
    Private Class AuthResponse
        Public Property accessToken As String
        Public Property refreshToken As String
    End Class

    ''' <summary>
    ''' Built by Json.NET from the getClients response through this constructor, which matches the
    ''' JSON id and name fields to its parameters because the properties are read-only.
    ''' </summary>
    Public Class Client

        Public ReadOnly Property Id As String
        Public ReadOnly Property Name As String
        Public Sub New(id As String, name As String)
            Me.Id = id
            Me.Name = name
        End Sub
    End Class

    Private Class InsertValvobexLogEventsRequest
        Public ReadOnly Property GsflogEventValues As List(Of Dictionary(Of String, Object))
        Public ReadOnly Property StartTimeStamp As DateTime
        Public ReadOnly Property EndTimeStamp As DateTime

        Public Sub New(gsflogEventValues As List(Of Dictionary(Of String, Object)), startTimeStamp As DateTime, endTimeStamp As DateTime)
            Me.GsflogEventValues = gsflogEventValues
            Me.StartTimeStamp = startTimeStamp
            Me.EndTimeStamp = endTimeStamp
        End Sub
    End Class

    Public Enum Environment
        Prod
        Dev
        Prototype
    End Enum

    ''' <summary>
    ''' Test hosts are only reachable when CanUseTestEnvironments is true; otherwise every
    ''' environment maps to the production host. For example, Environment.Dev gives DEV_HOST inside
    ''' the matching user domain and PROD_HOST everywhere else.
    ''' </summary>
    Public Shared ReadOnly Property Host(environment As Environment) As String
        Get
            Dim result As String
            If Not CanUseTestEnvironments Then
                result = PROD_HOST
            Else
                Select Case environment
                    Case PortailVALVOBEXManager.Environment.Prod
                        result = PROD_HOST
                    Case PortailVALVOBEXManager.Environment.Dev
                        result = DEV_HOST
                    Case PortailVALVOBEXManager.Environment.Prototype
                        result = PROTO_HOST
                    Case Else
                        result = PROD_HOST
                End Select
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' The setting is parsed case-insensitively as an Environment member name or number. Any other
    ''' text, such as the default "portal.example", is itself the host.
    ''' </summary>
    Public Shared ReadOnly Property Host As String
        Get
            Dim environmentName As String = My.Settings.PortailVALVOBEXEnvironment
            Dim parsed As Environment
            ' Enum.TryParse also accepts numbers, including undefined ones. "dev" gives Dev, "2"
            ' gives Prototype, and "7" parses but falls into Case Else, giving PROD_HOST.
            If Not [Enum].TryParse(environmentName, True, parsed) Then Return environmentName
            Return PortailVALVOBEXManager.Host(parsed)
        End Get
    End Property

    ''' <summary>
    ''' Environment names are written into the environment setting, which Host turns into the host.
    ''' A keyword other than "dev" or "prod" (case-sensitive) leaves it unchanged.
    ''' </summary>
    Public Shared Sub SetHostByKeyword(keyword As String)
        Select Case keyword
            Case DEV_KEYWORD
                My.Settings.PortailVALVOBEXEnvironment = Environment.Dev.ToString()
            Case PROD_KEYWORD
                My.Settings.PortailVALVOBEXEnvironment = Environment.Prod.ToString()
        End Select
    End Sub

    Public Shared ReadOnly Property CanUseTestEnvironments As Boolean
        Get
            ' Both sides are upper-cased, so the domain match ignores case.
            Return System.Environment.UserDomainName.ToUpper = "EXAMPLE"
        End Get
    End Property

    ''' <summary>
    ''' The plain text is encoded as UTF-16 and protected with CurrentUser scope, so only the same
    ''' Windows user can decrypt it. SetupToken and others read this output back from the
    ''' PortailVALVOBEXPassword setting.
    ''' </summary>
    Public Shared Function EncryptString(input As SecureString) As String
        Return Convert.ToBase64String(
             System.Security.Cryptography.ProtectedData.Protect(
             System.Text.Encoding.Unicode.GetBytes(ToInsecureString(input)),
             _entropy,
             System.Security.Cryptography.DataProtectionScope.CurrentUser))
    End Function

    ''' <summary>
    ''' Returns Nothing for empty input and for any failure, such as bad Base64 or data protected by
    ''' another user. Callers therefore receive Nothing as the password rather than an exception.
    ''' </summary>
    Public Shared Function DecryptStringToPlain(encryptedData As String) As String
        Try
            If String.IsNullOrEmpty(encryptedData) Then
                Return Nothing
            End If

            Dim decryptedData = System.Security.Cryptography.ProtectedData.Unprotect(
                    Convert.FromBase64String(encryptedData),
                    _entropy,
                    System.Security.Cryptography.DataProtectionScope.CurrentUser)
            Return System.Text.Encoding.Unicode.GetString(decryptedData)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The characters are appended one at a time, then the string is made read-only so the returned
    ''' value cannot be changed.
    ''' </summary>
    Public Shared Function ToSecureString(input As String) As SecureString
        Dim secure As New SecureString()
        For Each c As Char In input
            secure.AppendChar(c)
        Next
        secure.MakeReadOnly()
        Return secure
    End Function

    ''' <summary>
    ''' The secure contents are copied to an unmanaged BSTR and read into a managed string. The
    ''' Finally block zeroes and frees the BSTR even if the read throws.
    ''' </summary>
    Public Shared Function ToInsecureString(input As SecureString) As String
        Dim returnValue As String = String.Empty
        Dim ptr As IntPtr = System.Runtime.InteropServices.Marshal.SecureStringToBSTR(input)
        Try
            returnValue = System.Runtime.InteropServices.Marshal.PtrToStringBSTR(ptr)
        Finally
            System.Runtime.InteropServices.Marshal.ZeroFreeBSTR(ptr)
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Only checks that both settings are non-empty. It makes no server call and does not decrypt
    ''' the password, so a stored value that no longer decrypts still counts as valid.
    ''' </summary>
    Public Shared Function IsPortailVALVOBEXLoginValid() As Boolean
        If String.IsNullOrEmpty(My.Settings.PortailVALVOBEXUsername) OrElse String.IsNullOrEmpty(My.Settings.PortailVALVOBEXPassword) Then
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Authenticates the machine rather than the user. It posts the local PWD file content, machine
    ''' name and machine id as form data, and returns the token without placing it in the shared
    ''' header.
    ''' </summary>
    Public Shared Async Function GetMachineLogin(machineInfo As Objects.Machine.MachineInfoBasedOnFileAssociation) As Task(Of String)

        Dim host As String = PortailVALVOBEXManager.Host
        Dim uri As New Uri($"https://{host}/api/Auth/machineLogin")

        Dim values As New Dictionary(Of String, String)
        values.Add("PWD", VALVOBEXClientConfigManager.GetLocalPwdFileContentMultiline())
        values.Add("MachineName", machineInfo.GetMachineName())
        values.Add("MachineId", machineInfo.GetMachineID())

        Dim params = New FormUrlEncodedContent(values)

        Dim response = Await _httpClient.PostAsync(uri, params)
        ' A 401 and any other non-200 status both throw an ApplicationException with no message,
        ' so callers cannot tell them apart.
        Select Case response.StatusCode
            Case HttpStatusCode.OK
                Dim responseBody As String = Await response.Content.ReadAsStringAsync()
                Dim responseToken = JsonConvert.DeserializeObject(Of AuthResponse)(responseBody)
                Return responseToken.accessToken
            Case HttpStatusCode.Unauthorized
                Throw New ApplicationException
            Case Else
                Throw New ApplicationException
        End Select

    End Function

    ''' <summary>
    ''' Returns True only for a 200 from the health endpoint. Any other status and any exception,
    ''' including DNS or TLS failures, give False instead of throwing.
    ''' </summary>
    Public Shared Async Function IsPortalReachable() As Task(Of Boolean)

        Dim host As String = PortailVALVOBEXManager.Host
        Dim uri As New Uri($"https://{host}/api/health")

        Try
            Dim response = Await _httpClient.GetAsync(uri)
            Select Case response.StatusCode
                Case HttpStatusCode.OK
                    Return True
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Logs in as the machine first, then posts the downloaded file name with that machine token.
    ''' Completing without an exception means the server answered 200.
    ''' </summary>
    Public Shared Async Function MachineDownloadedFileUpdate(machineInfo As Objects.Machine.MachineInfoBasedOnFileAssociation) As Task

        Dim host As String = PortailVALVOBEXManager.Host

        Dim headerToken = Await GetMachineLogin(machineInfo)

        Dim fileName = machineInfo.GetFileName

        ' EscapeDataString keeps spaces, '&' or '?' in the file name from breaking the query
        ' string.
        Dim uri As New Uri($"https://{host}/api/PriceLists/fileDownloaded?filename={Uri.EscapeDataString(fileName)}")

        Using requestMessage As New HttpRequestMessage(HttpMethod.Post, uri)
            requestMessage.Headers.Authorization = New AuthenticationHeaderValue("Bearer", headerToken)

            Dim response = Await _httpClient.SendAsync(requestMessage)
            Select Case response.StatusCode
                Case HttpStatusCode.OK
                    Dim responseBody As String = Await response.Content.ReadAsStringAsync()
                    Dim responseToken = JsonConvert.DeserializeObject(Of AuthResponse)(responseBody)
                Case HttpStatusCode.Unauthorized
                    Throw New ApplicationException
                Case Else
                    Throw New ApplicationException
            End Select
        End Using

    End Function

    ''' <summary>
    ''' If the stored password cannot be decrypted, Nothing is sent as the password.
    ''' </summary>
    Public Shared Async Function SetupToken() As Task
        Await SetupToken(My.Settings.PortailVALVOBEXUsername, DecryptStringToPlain(My.Settings.PortailVALVOBEXPassword))
    End Function

    ''' <summary>
    ''' Posts the email and password as a form to the login endpoint of the settings host and
    ''' returns only the access token.
    ''' </summary>
    Private Shared Async Function GetToken(username As String, password As String) As Task(Of String)
        Dim host As String = PortailVALVOBEXManager.Host
        Dim uri As New Uri($"https://{host}/api/Auth/login")

        Dim values As New Dictionary(Of String, String)
        values.Add("email", username)
        values.Add("password", password)

        Dim content = New FormUrlEncodedContent(values)
        Dim response

        Try
            response = Await _httpClient.PostAsync(uri, content)
        Catch ex As HttpRequestException
            ' Transport failures from the login surface as ApplicationException, not
            ' HttpRequestException, which is kept as the inner exception.
            Throw New ApplicationException(ex.InnerException.Message, ex)
        End Try

        Select Case response.StatusCode
            Case HttpStatusCode.OK
                Dim responseBody As String = Await response.Content.ReadAsStringAsync()
                Dim responseToken = JsonConvert.DeserializeObject(Of AuthResponse)(responseBody)
                Return responseToken.accessToken

            Case HttpStatusCode.Unauthorized
                Throw New ApplicationException
            Case Else
                Throw New ApplicationException
        End Select
    End Function

    ''' <summary>
    ''' Exchanges a user token for one scoped to the given client id, which is passed as a query
    ''' parameter. Any status other than 200 throws.
    ''' </summary>
    Private Shared Async Function GetClientSpecificToken(token As String, client As String) As Task(Of String)
        Dim host As String = PortailVALVOBEXManager.Host
        Dim uri As New Uri($"https://{host}/api/Auth/requestClient?client=" & client)

        Using requestMessage As New HttpRequestMessage(HttpMethod.Get, uri)
            requestMessage.Headers.Authorization = New AuthenticationHeaderValue("Bearer", token)

            Dim response = Await _httpClient.SendAsync(requestMessage)
            Select Case response.StatusCode
                Case HttpStatusCode.OK
                    Dim responseBody As String = Await response.Content.ReadAsStringAsync()
                    Dim responseToken = JsonConvert.DeserializeObject(Of AuthResponse)(responseBody)
                    Return responseToken.accessToken
                Case Else
                    Throw New ApplicationException
            End Select
        End Using

    End Function

    ''' <summary>
    ''' The steps run in order: user login, then a client-token exchange for the admin account, then
    ''' the header assignment. Because the header is set last, a failure at any earlier step leaves
    ''' the previous header in place.
    ''' </summary>
    Public Shared Async Function SetupToken(username As String, password As String) As Task

        Dim token = Await GetToken(username, password)

        ' The admin username is matched case-insensitively, and that account must work through a
        ' client. An empty client id from the FTP configuration raises an exception whose message
        ' asks the user to set the client in the configuration.
        If username.ToLower = "admin@portal.example" Then
            Dim client = FTP.FTPManager.GetClientID()
            If String.IsNullOrEmpty(client) Then
                Throw New ApplicationException("Vous devez spécifier le client dans la configuration.")
            End If
            token = Await GetClientSpecificToken(token, client)
        End If


        _httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", token)
    End Function

    Public Shared Async Function GetPWD(Optional refreshToken As Boolean = False) As Task(Of String)

        ' Logs in only when asked to refresh or when no token is cached yet, so repeated calls
        ' reuse one login.
        If refreshToken OrElse _httpClient.DefaultRequestHeaders.Authorization Is Nothing Then

            Try
                Await SetupToken()
            Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex.InnerException Is HttpRequestException
                If Not String.IsNullOrEmpty(My.Settings.PortailVALVOBEXLastPWD) Then
                    Return My.Settings.PortailVALVOBEXLastPWD
                Else
                    Throw
                End If
            End Try
        End If

        Dim host As String = PortailVALVOBEXManager.Host
        Dim uri As New Uri($"https://{host}/api/Auth/getPWD")

        Using requestMessage As New HttpRequestMessage(HttpMethod.Get, uri)

            Dim response = Await _httpClient.SendAsync(requestMessage)
            Select Case response.StatusCode
                Case HttpStatusCode.OK
                    Dim responseBody As String = Await response.Content.ReadAsStringAsync()
                    ' Stored so the offline fallback above has a recent value.
                    My.Settings.PortailVALVOBEXLastPWD = responseBody
                    Return responseBody
                Case HttpStatusCode.Forbidden
                    Throw New ApplicationException
                Case HttpStatusCode.Unauthorized
                    ' Retries only once. The first 401 triggers a new login and a recursive call
                    ' with refreshToken True, and a second 401 then throws instead of recursing
                    ' again.
                    If refreshToken Then
                        Throw New ApplicationException
                    Else
                        Await SetupToken()
                        Return Await GetPWD(True)
                    End If
                Case Else
                    Throw New ApplicationException
            End Select
        End Using
    End Function

    ''' <summary>
    ''' The login and the client-token exchange always use Host from the settings. Only the final
    ''' getPWD request honours environmentOverride. Neither the shared header nor
    ''' PortailVALVOBEXLastPWD is touched.
    ''' </summary>
    Public Shared Async Function GetClientPWD(clientID As String, Optional environmentOverride As Environment? = Nothing) As Task(Of String)

        ' The user and client tokens are obtained fresh on each call.
        Dim token = Await GetToken(My.Settings.PortailVALVOBEXUsername, DecryptStringToPlain(My.Settings.PortailVALVOBEXPassword))
        Dim clientToken = Await GetClientSpecificToken(token, clientID)


        Dim host As String
        ' For example, passing Environment.Prod sends the request to the production host even when
        ' the settings point at the QA host.
        If environmentOverride.HasValue Then
            host = PortailVALVOBEXManager.Host(environmentOverride.Value)
        Else
            host = PortailVALVOBEXManager.Host
        End If
        Dim uri As New Uri($"https://{host}/api/Auth/getPWD")

        Using requestMessage As New HttpRequestMessage(HttpMethod.Get, uri)
            requestMessage.Headers.Authorization = New AuthenticationHeaderValue("Bearer", clientToken)

            Dim response = Await _httpClient.SendAsync(requestMessage)
            Select Case response.StatusCode
                Case HttpStatusCode.OK
                    Dim responseBody As String = Await response.Content.ReadAsStringAsync()
                    Return responseBody
                Case HttpStatusCode.Unauthorized
                    Throw New ApplicationException
                Case HttpStatusCode.Forbidden
                    Throw New ApplicationException
                Case Else
                    Throw New ApplicationException
            End Select
        End Using
    End Function

    ''' <summary>
    ''' Checks credentials against the given environment instead of the settings. Success means a
    ''' 200 from login and, for accounts other than the admin account, a 200 from getPWD with the
    ''' new token. Nothing is stored, and any failure throws ApplicationException.
    ''' </summary>
    Public Shared Async Function ValidateLogin(username As String, password As String, environment As Environment) As Task

        Dim host As String = PortailVALVOBEXManager.Host(environment)
        Dim uri As New Uri($"https://{host}/api/Auth/login")

        Dim values As New Dictionary(Of String, String)
        values.Add("email", username)
        values.Add("password", password)

        Dim content = New FormUrlEncodedContent(values)

        Try
            Dim response = Await _httpClient.PostAsync(uri, content)
            Dim payload As String

            Select Case response.StatusCode
                Case HttpStatusCode.OK
                    Dim responseBody As String = Await response.Content.ReadAsStringAsync()
                    Dim responseToken = JsonConvert.DeserializeObject(Of AuthResponse)(responseBody)
                    payload = responseToken.accessToken
                Case HttpStatusCode.Unauthorized
                    Throw New ApplicationException
                Case Else
                    Throw New ApplicationException
            End Select

            ' The admin account stops once the login succeeds, so getPWD is only checked for other
            ' accounts.
            If (username.ToLower = "admin@portal.example") Then Exit Function

            uri = New Uri($"https://{PortailVALVOBEXManager.Host(environment)}/api/Auth/getPWD")

            Using requestMessage As New HttpRequestMessage(HttpMethod.Get, uri)
                requestMessage.Headers.Authorization = New AuthenticationHeaderValue("Bearer", payload)

                response = Await _httpClient.SendAsync(requestMessage)
                Select Case response.StatusCode
                    Case HttpStatusCode.OK
                        Return
                    Case HttpStatusCode.Forbidden
                        Throw New ApplicationException
                    Case Else
                        Throw New ApplicationException
                End Select
            End Using

        Catch ex As ApplicationException
            ' ApplicationExceptions thrown above pass through unchanged.
            Throw
        Catch ex As Exception
            ' Any other error, such as a network or JSON failure, is replaced by a bare
            ' ApplicationException that does not keep the original cause.
            Throw New ApplicationException
        End Try
    End Function

    ''' <summary>
    ''' The caller picks the host, so clients can be listed from another environment while the
    ''' credentials still come from the settings.
    ''' </summary>
    Public Shared Async Function GetClients(host As String) As Task(Of List(Of Client))
        Return Await GetClients(My.Settings.PortailVALVOBEXUsername, DecryptStringToPlain(My.Settings.PortailVALVOBEXPassword), host)
    End Function

    ''' <summary>
    ''' Logs in at the given host, then calls getClients with that token, using the same error
    ''' mapping as ValidateLogin. The shared header is not used or changed.
    ''' </summary>
    Private Shared Async Function GetClients(username As String, password As String, host As String) As Task(Of List(Of Client))
        Dim uri As New Uri($"https://{host}/api/Auth/login")
        Dim payload As String

        Dim values As New Dictionary(Of String, String)
        values.Add("email", username)
        values.Add("password", password)

        Dim content = New FormUrlEncodedContent(values)

        Try
            Dim response = Await _httpClient.PostAsync(uri, content)

            Select Case response.StatusCode
                Case HttpStatusCode.OK
                    Dim responseBody As String = Await response.Content.ReadAsStringAsync()
                    Dim responseToken = JsonConvert.DeserializeObject(Of AuthResponse)(responseBody)
                    payload = responseToken.accessToken
                Case HttpStatusCode.Unauthorized
                    Throw New ApplicationException
                Case Else
                    Throw New ApplicationException
            End Select

            uri = New Uri($"https://{host}/api/Clients/getClients")

            Using requestMessage As New HttpRequestMessage(HttpMethod.Get, uri)
                requestMessage.Headers.Authorization = New AuthenticationHeaderValue("Bearer", payload)

                response = Await _httpClient.SendAsync(requestMessage)
                Select Case response.StatusCode
                    Case HttpStatusCode.OK
                        Dim responseBody As String = Await response.Content.ReadAsStringAsync()
                        Return JsonConvert.DeserializeObject(Of List(Of Client))(responseBody)
                    Case HttpStatusCode.Forbidden
                        Throw New ApplicationException
                    Case Else
                        Throw New ApplicationException
                End Select
            End Using

        Catch ex As ApplicationException
            Throw
        Catch ex As Exception
            Throw New ApplicationException
        End Try
    End Function


    ''' <summary>
    ''' Posts to the settings endpoint using the shared header token, logging in first if none is
    ''' cached. On a 401 it logs in again and retries once with refreshToken True, and a second 401
    ''' throws.
    ''' </summary>
    Public Shared Async Function SetWorkEventSettings(Optional refreshToken As Boolean = False) As Task

        If refreshToken OrElse _httpClient.DefaultRequestHeaders.Authorization Is Nothing Then
            Await SetupToken()
        End If


        Dim parameters = New Dictionary(Of String, String)
        Dim host As String = PortailVALVOBEXManager.Host
        ' The query string is built by joining the key=value pairs with '&'. With no entries, the
        ' URI ends with a bare '?'.
        Dim uri As New Uri($"https://{host}/api/Dashboard/ValvobexLogEvents/setSettings" & "?" & String.Join("&", parameters.Select(Function(v) $"{v.Key}={v.Value}")))

        Using requestMessage As New HttpRequestMessage(HttpMethod.Post, uri)

            Try
                Dim response = Await _httpClient.SendAsync(requestMessage)

                Select Case response.StatusCode
                    Case HttpStatusCode.Forbidden
                        Throw New ApplicationException
                    Case HttpStatusCode.InternalServerError
                        Throw New ApplicationException
                    Case HttpStatusCode.OK

                    Case HttpStatusCode.Unauthorized
                        If Not refreshToken Then
                            Await SetupToken()
                            Await SetWorkEventSettings(True)
                        Else
                            Throw New ApplicationException
                        End If
                    Case Else
                        Throw New ApplicationException
                End Select
            Catch ex As HttpRequestException
                ' Transport failures become an ApplicationException that carries the inner
                ' exception's message but not the exception itself.
                Throw New ApplicationException(ex.InnerException.Message)
            End Try
        End Using

    End Function

End Class
