Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.SessionState

'The save page's part: a posted form in HttpContext.Current, and the user's session
Public Class PostedForm
    Inherits SimpleWorkerRequest
    ''' <summary>
    ''' UTF-8 bytes of the posted form. They serve as the whole request body, and their count is the
    ''' Content-Length.
    ''' </summary>
    Private ReadOnly Body As Byte()

    ''' <summary>
    ''' The base arguments are application path "/", the current directory as physical root, page
    ''' save.aspx, an empty query string, and a StringWriter that takes the response output, which
    ''' nothing reads.
    ''' </summary>
    Private Sub New(ByVal form As String)
        MyBase.New("/", Directory.GetCurrentDirectory(), "save.aspx", "", New StringWriter())
        Body = Encoding.UTF8.GetBytes(form)
    End Sub

    Public Overrides Function GetHttpVerbName() As String
        Return "POST"
    End Function

    ''' <summary>
    ''' Request.Form parses the body only under this content type. The length counts bytes, not
    ''' characters: "a=ă" is 3 characters but 4 bytes.
    ''' </summary>
    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        If index = HeaderContentType Then
            Return "application/x-www-form-urlencoded"
        ElseIf index = HeaderContentLength Then
            Return Body.Length.ToString()
        End If
        Return MyBase.GetKnownRequestHeader(index)
    End Function

    ''' <summary>
    ''' With the body preloaded and marked complete, the runtime takes everything from Body and
    ''' reads nothing further.
    ''' </summary>
    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return Body
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    'form: URL-encoded, as a browser posts it; roles: the user's role codes, separated by commas
    Public Shared Sub Post(ByVal form As String, ByVal pos As String, Optional ByVal roles As String = "")
        ' Each call replaces HttpContext.Current, so the previous form and session values are gone
        ' for every later reader, such as isUserRole.
        Dim context As New HttpContext(New PostedForm(form))
        ' The arguments give session id "save", a 20-minute timeout, a new in-process session and
        ' a writable container, so the two assignments below are accepted.
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer("save", New SessionStateItemCollection(),
            New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        context.Session("U_POS") = pos
        ' With the default "", isUserRole finds no non-empty role.
        context.Session("U_ROLES") = roles
        HttpContext.Current = context
    End Sub
End Class
