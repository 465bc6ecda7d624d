' Shows a WebView2 sign-in dialog and captures the result from the address it finally reaches. On
' load it works out a base address and a start page from the "Url" app setting, gives the control
' a new empty user-data folder, initializes it and opens the start page with "?assist=1". Every
' navigation passes through NavigationStarting. When one matches the finish page built from the
' same base address, the "upn" and "assist_token" values are read from its fragment or query. They
' are stored in UserEmail and _accessToken, and the form closes with DialogResult.OK. _done
' ensures the finish page is handled only once per initialization.
Option Compare Text

Imports System.Configuration
Imports System.Web
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Public Class Authenticate

    ''' <summary>
    ''' Read once when the form is constructed. A missing key yields Nothing, which VB's &lt;&gt;
    ''' and IsNullOrEmpty treat like "", so the built-in default address is used.
    ''' </summary>
    Public URL_Config As String = ConfigurationManager.AppSettings("Url")
    ''' <summary>
    ''' Replaced during initialization with the resolved base address plus "/assist-finish.html",
    ''' before any navigation is watched.
    ''' </summary>
    Private FinishUri As String = "https://portal.example/assist-finish.html"

    Private _UserEmail As String
    Private _navHooked As Boolean
    ''' <summary>
    ''' Reset by each initialization and set once the finish page is parsed, so navigations after
    ''' that are ignored.
    ''' </summary>
    Private _done As Boolean = False
    ''' <summary>
    ''' Holds the assist_token from the finish page, or "" when none was present.
    ''' </summary>
    Public _accessToken As String = ""
    Private _profileFolder As String = Nothing

    Public Property UserEmail As String
        Get
            Return _UserEmail
        End Get
        Set(ByVal value As String)
            _UserEmail = value
        End Set
    End Property

    Private Sub Authenticate_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        InitializeWebView2FreshAsync()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
    End Sub

    Private Function ExtractFragmentParam(uriStr As String, key As String) As String
        Dim u As New Uri(uriStr)
        Dim frag = u.Fragment
        ' Uri.Fragment keeps the leading "#", which ParseQueryString would otherwise fold into the
        ' first key.
        If frag.StartsWith("#") Then frag = frag.Substring(1)

        Dim fromFrag = ParseKv(frag, key)
        If Not String.IsNullOrEmpty(fromFrag) Then Return fromFrag

        ' Fallback: sometimes tokens land in query/hash mix
        Dim q = u.Query
        If q.StartsWith("?") Then q = q.Substring(1)
        Return ParseKv(q, key)
    End Function

    Private Function ParseKv(kv As String, key As String) As String
        ' Empty input and a missing key both give Nothing, which the caller treats as "not found".
        ' A repeated key comes back as its values joined with commas.
        If String.IsNullOrEmpty(kv) Then Return Nothing
        Dim qs = HttpUtility.ParseQueryString(kv)
        ' ParseQueryString has already decoded the value once.
        Return qs(key)
    End Function

    Private Function IsFinishUri(uriStr As String) As Boolean
        Try
            Dim u As New Uri(uriStr)
            Dim expected As New Uri(FinishUri)
            Return u.Scheme.Equals("https", StringComparison.OrdinalIgnoreCase) AndAlso
               u.Host.Equals(expected.Host, StringComparison.OrdinalIgnoreCase) AndAlso
               u.Port = expected.Port AndAlso
               u.AbsolutePath.TrimEnd("/"c).EndsWith("/assist-finish.html",
                                                     StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    Private Sub WebView21_Click(sender As Object, e As EventArgs) Handles WebView21.Click

    End Sub

    Private Async Function InitializeWebView2FreshAsync() As Task
        Try
            _done = False


            Dim url As String

            ' A setting with "://" is a plain address; only other values are decrypted.
            If URL_Config <> "" AndAlso InStr(URL_Config, "://") = 0 Then
                url = EncryptionHelper.DecryptStringLOCAL(URL_Config)
            ElseIf URL_Config <> "" Then
                url = URL_Config
            Else
                url = "https://portal.example"
            End If

            Dim path As String

            If String.IsNullOrEmpty(URL_Config) Then
                path = "https://portal.example/azure.aspx" ' prod
            ElseIf InStr(URL_Config, "://") = 0 Then
                path = EncryptionHelper.DecryptStringLOCAL(URL_Config) + "/azure.aspx" ' test
            Else
                path = URL_Config ' test
            End If

            FinishUri = url + "/assist-finish.html"

            ' Dedicated, fresh profile per action
            _profileFolder = System.IO.Path.Combine(
            System.IO.Path.GetTempPath(), "WelleniaAssistWebView", Guid.NewGuid().ToString("N"))
            IO.Directory.CreateDirectory(_profileFolder)

            WebView21.CreationProperties = New CoreWebView2CreationProperties With {
            .UserDataFolder = _profileFolder
        }

            ' Both initialization handlers are attached before the Await, so they see the
            ' completion event. The second one turns off password and form autofill for this
            ' profile.
            AddHandler WebView21.CoreWebView2InitializationCompleted,
            Sub(s, args)
                If Not args.IsSuccess Then
                    DebugLogger.AppendDebugMessage("WebView2 init failed: " & args.InitializationException?.Message)
                End If
            End Sub

            AddHandler WebView21.NavigationCompleted,
            Sub(s, n)
                If Not n.IsSuccess Then
                    DebugLogger.AppendDebugMessage("NavigationCompleted error: " & CStr(n.WebErrorStatus))
                End If
            End Sub

            AddHandler WebView21.CoreWebView2InitializationCompleted,
             Sub(s, args)
                 If args.IsSuccess Then
                     WebView21.CoreWebView2.Settings.IsPasswordAutosaveEnabled = False
                     WebView21.CoreWebView2.Settings.IsGeneralAutofillEnabled = False
                 End If
             End Sub

            ' Must be after CreationProperties and before EnsureCoreWebView2Async
            Await WebView21.EnsureCoreWebView2Async()
            ' The query marker goes on the page path, while FinishUri is built from the base
            ' address.
            WebView21.CoreWebView2.Navigate(path + "?assist=1")

            DebugLogger.AppendDebugMessage("URL: " + path + "?assist=1")
            DebugLogger.AppendDebugMessage("FinishURL: " + FinishUri)

        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"InitializeWebView2FreshAsync: {ex.Message} | {ex.StackTrace}")
        End Try
    End Function

    Private Async Function ClearAuthStateAsync() As Task
        Try

            ' Makes sure CoreWebView2 exists before its cookie manager and profile are used.
            Await WebView21.EnsureCoreWebView2Async()


            ' Clear cookies, storage and disk cache
            WebView21.CoreWebView2.CookieManager.DeleteAllCookies()
            Dim kinds = CoreWebView2BrowsingDataKinds.AllDomStorage Or
                        CoreWebView2BrowsingDataKinds.Cookies Or
                        CoreWebView2BrowsingDataKinds.DiskCache

            ' The MinValue to MaxValue range removes the chosen data kinds regardless of age.
            Await WebView21.CoreWebView2.Profile.ClearBrowsingDataAsync(
                kinds, DateTime.MinValue, DateTime.MaxValue)

        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"ClearAuthStateAsync: {ex.Message}")
        End Try
    End Function

    Private Async Sub WebView21_NavigationStarting(sender As Object, e As CoreWebView2NavigationStartingEventArgs) Handles WebView21.NavigationStarting
        Try
            ' Once the token is captured, later events are ignored, including the one raised by
            ' Close.
            If _done Then Exit Sub

            Dim url = e.Uri

            If IsFinishUri(url) Then
                _accessToken = ""

                ' Parse UPN and token from the finish URL fragment
                Dim upn = ExtractFragmentParam(url, "upn")
                Dim token = ExtractFragmentParam(url, "assist_token")

                If Not String.IsNullOrEmpty(upn) Then
                    UserEmail = Replace(upn, "_", "@")
                    DebugLogger.AppendDebugMessage($"Assist UPN/email received via fragment: {upn} / {UserEmail}")
                Else
                    DebugLogger.AppendDebugMessage("Assist finish reached but no #upn fragment present.")
                End If

                If Not String.IsNullOrEmpty(token) Then
                    _accessToken = token
                    DebugLogger.AppendDebugMessage("Access token received, length: " & CStr(Len(_accessToken)))
                Else
                    DebugLogger.AppendDebugMessage("Assist finish reached but no assist_token in fragment.")
                End If

                ' The flag is set and the navigation is cancelled before closing, so the finish
                ' page is never loaded.
                _done = True
                e.Cancel = True
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If

        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"NavigationStarting (finish parse): {ex.Message} | {ex.StackTrace}")
        End Try
    End Sub

    Private Async Function RecreateWebViewWithFreshProfileAsync() As Task
        ' Like initialization, this uses a new random folder, here passed as the environment's
        ' user-data folder rather than through CreationProperties.
        Dim tempCacheDirectory As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "WelleniaAssistWebView", Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(tempCacheDirectory)

        Dim environment = Await CoreWebView2Environment.CreateAsync(Nothing, tempCacheDirectory)
        Await WebView21.EnsureCoreWebView2Async(environment)
    End Function

    Public Async Sub LogoutAsync()
        Try
            ' Sign out the user from Azure AD
            Await WebView21.EnsureCoreWebView2Async()

            ' Logout request URL (Azure AD specific)
            Dim logoutUrl As String = $"https://login.microsoftonline.com/{123}/oauth2/v2.0/logout"

            WebView21.CoreWebView2.Navigate(logoutUrl)

        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"LogoutAsync: {ex.Message} | {ex.StackTrace}")
            MessageBox.Show($"Logout failed: {ex.Message}", "Logout Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
