' Stand-in for the WebView2 browser control: a browser is not rebuilt here. It holds only the members
' that the app calls. Navigate performs the request over HTTP, follows redirects itself and raises
' NavigationStarting for every address before it is requested (a handler may cancel it), then
' NavigationCompleted. The control shows the address it is on; pages are not rendered.
Imports System.Net
Imports Microsoft.Web.WebView2.Core

Namespace Microsoft.Web.WebView2.Core
    <Flags>
    Public Enum CoreWebView2BrowsingDataKinds
        AllDomStorage = &H3F
        Cookies = &H40
        DiskCache = &H100
    End Enum

    Public Enum CoreWebView2WebErrorStatus
        Unknown = 0
        ConnectionAborted = 9
        OperationCanceled = 14
    End Enum

    Public Class CoreWebView2NavigationStartingEventArgs
        Inherits EventArgs
        Public ReadOnly Property Uri As String
        Public Property Cancel As Boolean
        Friend Sub New(uri As String)
            _Uri = uri
        End Sub
    End Class

    Public Class CoreWebView2NavigationCompletedEventArgs
        Inherits EventArgs
        Public ReadOnly Property IsSuccess As Boolean
        Public ReadOnly Property WebErrorStatus As CoreWebView2WebErrorStatus
        Friend Sub New(success As Boolean, status As CoreWebView2WebErrorStatus)
            _IsSuccess = success : _WebErrorStatus = status
        End Sub
    End Class

    Public Class CoreWebView2InitializationCompletedEventArgs
        Inherits EventArgs
        Public ReadOnly Property IsSuccess As Boolean = True
        Public ReadOnly Property InitializationException As Exception
    End Class

    Public Class CoreWebView2Settings
        ''' <summary>
        ''' The password autosave default of True differs from WebView2, where
        ''' IsPasswordAutosaveEnabled starts as False.
        ''' </summary>
        Public Property IsPasswordAutosaveEnabled As Boolean = True
        Public Property IsGeneralAutofillEnabled As Boolean = True
    End Class

    Public Class CoreWebView2CookieManager
        Friend Cookies As New CookieContainer()
        Public Sub DeleteAllCookies()
            Cookies = New CookieContainer()
        End Sub
    End Class

    Public Class CoreWebView2Profile
        Private ReadOnly _cookies As CoreWebView2CookieManager
        Friend Sub New(cookies As CoreWebView2CookieManager)
            _cookies = cookies
        End Sub
        ''' <summary>
        ''' This stub clears only cookies and ignores the time range and every other data kind,
        ''' while WebView2 clears each requested kind within the given times.
        ''' </summary>
        Public Function ClearBrowsingDataAsync(dataKinds As CoreWebView2BrowsingDataKinds, startTime As DateTime, endTime As DateTime) As Task
            If (dataKinds And CoreWebView2BrowsingDataKinds.Cookies) <> 0 Then _cookies.DeleteAllCookies()
            Return Task.CompletedTask
        End Function
    End Class

    Public Class CoreWebView2Environment
        Public ReadOnly Property UserDataFolder As String
        Private Sub New(folder As String)
            _UserDataFolder = folder
        End Sub
        Public Shared Function CreateAsync(Optional browserExecutableFolder As String = Nothing, Optional userDataFolder As String = Nothing) As Task(Of CoreWebView2Environment)
            Return Task.FromResult(New CoreWebView2Environment(userDataFolder))
        End Function
        ''' <summary>
        ''' This gives the version of the assembly holding this stub, unlike WebView2, which reports
        ''' the version of the installed browser runtime.
        ''' </summary>
        Public Shared Function GetAvailableBrowserVersionString(Optional browserExecutableFolder As String = Nothing, Optional userDataFolder As String = Nothing) As String
            Return GetType(CoreWebView2Environment).Assembly.GetName().Version.ToString()
        End Function
    End Class

    Public Class CoreWebView2
        Private ReadOnly _owner As WinForms.WebView2
        Public ReadOnly Property Settings As New CoreWebView2Settings()
        Public ReadOnly Property CookieManager As New CoreWebView2CookieManager()
        Public ReadOnly Property Profile As CoreWebView2Profile
        Public ReadOnly Property Source As String = "about:blank"

        Friend Sub New(owner As WinForms.WebView2)
            _owner = owner
            _Profile = New CoreWebView2Profile(CookieManager)
        End Sub

        Public Sub Navigate(uri As String)
            Task.Run(Sub() Run(uri))
        End Sub

        Private Sub Run(uri As String)
            Dim ok As Boolean = False
            Dim status = CoreWebView2WebErrorStatus.Unknown
            Try
                For hop = 1 To 20
                    Dim starting As New CoreWebView2NavigationStartingEventArgs(uri)
                    _owner.Invoke(Sub() _owner.RaiseNavigationStarting(starting))
                    If starting.Cancel Then
                        status = CoreWebView2WebErrorStatus.OperationCanceled
                        Exit For
                    End If
                    _Source = uri
                    _owner.Invoke(Sub() _owner.Text = uri)
                    Dim req = CType(WebRequest.Create(uri), HttpWebRequest)
                    req.AllowAutoRedirect = False
                    req.CookieContainer = CookieManager.Cookies
                    Dim resp As HttpWebResponse
                    Try
                        resp = CType(req.GetResponse(), HttpWebResponse)
                    Catch ex As WebException When ex.Response IsNot Nothing
                        resp = CType(ex.Response, HttpWebResponse)
                    End Try
                    Using resp
                        Dim code = CInt(resp.StatusCode)
                        Dim location = resp.Headers("Location")
                        If code >= 300 AndAlso code < 400 AndAlso Not String.IsNullOrEmpty(location) Then
                            uri = New Uri(New Uri(uri), location).ToString()
                            Continue For
                        End If
                        ok = code < 400
                        Exit For
                    End Using
                Next
            Catch ex As Exception
                status = CoreWebView2WebErrorStatus.ConnectionAborted
            End Try
            Try
                _owner.Invoke(Sub() _owner.RaiseNavigationCompleted(New CoreWebView2NavigationCompletedEventArgs(ok, status)))
            Catch ex As ObjectDisposedException
            Catch ex As InvalidOperationException
                ' The window closed during the navigation.
            End Try
        End Sub
    End Class
End Namespace

Namespace Microsoft.Web.WebView2.WinForms
    Public Class CoreWebView2CreationProperties
        Public Property UserDataFolder As String
    End Class

    Public Class WebView2
        Inherits Control
        Implements ComponentModel.ISupportInitialize

        Public Property AllowExternalDrop As Boolean
        Public Property CreationProperties As CoreWebView2CreationProperties
        Public Property DefaultBackgroundColor As Color
        Public Property ZoomFactor As Double = 1.0
        Public ReadOnly Property CoreWebView2 As CoreWebView2

        Public Event CoreWebView2InitializationCompleted As EventHandler(Of CoreWebView2InitializationCompletedEventArgs)
        Public Event NavigationStarting As EventHandler(Of CoreWebView2NavigationStartingEventArgs)
        Public Event NavigationCompleted As EventHandler(Of CoreWebView2NavigationCompletedEventArgs)

        ''' <summary>
        ''' The environment argument and CreationProperties are ignored, and the initialization
        ''' event fires synchronously during the call, unlike WebView2, which starts a browser
        ''' process using them and completes later.
        ''' </summary>
        Public Function EnsureCoreWebView2Async(Optional environment As CoreWebView2Environment = Nothing) As Task
            If _CoreWebView2 Is Nothing Then
                _CoreWebView2 = New CoreWebView2(Me)
                RaiseEvent CoreWebView2InitializationCompleted(Me, New CoreWebView2InitializationCompletedEventArgs())
            End If
            Return Task.CompletedTask
        End Function

        Friend Sub RaiseNavigationStarting(e As CoreWebView2NavigationStartingEventArgs)
            RaiseEvent NavigationStarting(Me, e)
        End Sub

        Friend Sub RaiseNavigationCompleted(e As CoreWebView2NavigationCompletedEventArgs)
            RaiseEvent NavigationCompleted(Me, e)
        End Sub

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            TextRenderer.DrawText(e.Graphics, Text, Font, ClientRectangle, ForeColor, TextFormatFlags.WordBreak)
        End Sub

        Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace
