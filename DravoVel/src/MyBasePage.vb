' Builds the shared page frame and installs the web application. MyBasePage, the base page, builds
' header and footer HTML once per session and keeps it in Session, comparing AppVersion with the
' latest version the reporting agent reports. It also persists each page's sort expression in
' ViewState and a cookie named after the page file, and passes focus, scroll and alert data to the
' browser as startup scripts and hidden fields. MyInstaller registers ASP.NET with IIS, creates
' the IIS application and writes URL shortcuts. Uninstall reads the site saved by Install and
' undoes those steps, ignoring most failures.
Imports BWUtilities
Imports System.DirectoryServices
Imports System.Configuration.Install
Imports System.ComponentModel
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class MyBasePage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set only on a first request, from the Session copy, and left unset on postbacks.
    ''' </summary>
    Protected TopBlock As String
    Protected BottomBlock As String

    Private Const ValidateErrorString As String = "Current page contains invalid values in some form fields. Please correct them."

    ' Copy to RemotingClient
    ' Copy to Error.aspx.vb
    Public Const AppVersion As String = "1.2"

    ' Helper function to implement PageIsInvalid();
    Private m_ctrlFocusControl As Control
    Private m_ctrlScrollIntoView As Control

    ''' <summary>
    ''' Shared, so every page instance and user in the application domain draws from one counter.
    ''' </summary>
    Protected Shared ZIndexCounter As Integer = 0

#Region " Sort Order "
    ''' <summary>
    ''' The last path segment of the executing page, so each page keeps its own sort cookie.
    ''' </summary>
    Protected m_SortCookieName As String
    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
        If Not Me.IsPostBack Then
            ' The header, and the remoting call inside it, are built once per session; later first
            ' requests reuse the Session copy.
            If Session.Item("TopBlock") Is Nothing Then
                TopBlock = "<div width='100%' height='8px' style='background-color:#EEEEEE'>&nbsp;</div>" & _
                           "<table cellspacing='0' cellpadding='0' style='padding-top:6px'><tr><td><a href='Default.aspx'>Home</a></td><td>&nbsp;|&nbsp;</td><td><a href='ReportJobProperties.aspx?id=new'>New Report Job</a></td><td>&nbsp;|&nbsp;</td><td align='right'><a href='Configuration.aspx'>Configuration</a></td></tr></table>"
                ' TopBlock header element
                '
                TopBlock += "<table align=center width=400px cellspacing=0 cesspadding=0>" & _
                            "<tr>" & _
                            "<td><div id='waitdiv' style='position:absolute;display:none'>" & _
                            "<table cellspacing=0 cesspadding=0>" & _
                            "<tr><td><marquee behavior=alternate scrollamount=1 scrolldelay=20 truespeed=true width=400>Please wait. Page is loading...</marquee></td></tr>" & _
                            "</table></div></td>" & _
                            "</tr>" & _
                            "</table>"

                Dim LatestVersion As String = Nothing

                Try
                    LatestVersion = RemotingClient.GetReportingServiceAgent().GetPropValue("LatestBWReportsAppsVersion")
                Catch ex As Exception
                    ' On the error page a failure is swallowed so the page can still render;
                    ' LatestVersion stays Nothing and no banner is added. Every other page
                    ' rethrows the exception.
                    If Not TypeOf Me.Page Is DravoVel.ErrorPage Then
                        Throw
                    End If
                End Try

                If LatestVersion IsNot Nothing Then
                    Dim AppVersionParts() As String, LatestVersionParts() As String
                    ' Only the first two dot-separated parts are compared, so LatestVersion needs
                    ' at least two numeric parts. With AppVersion 1.2, a latest version of 1.3 or
                    ' 2.0 adds the banner, while 1.2 or 1.1 adds nothing.
                    AppVersionParts = AppVersion.Split(".")
                    LatestVersionParts = LatestVersion.Split(".")
                    If CInt(LatestVersionParts(0)) > CInt(AppVersionParts(0)) OrElse CInt(LatestVersionParts(0)) = CInt(AppVersionParts(0)) AndAlso CInt(LatestVersionParts(1)) > CInt(AppVersionParts(1)) Then
                        TopBlock += "<p style='background-color:#efd3a8;border:1px #DDDDDD solid;padding:4px'>New version of reporting service and web application is available: " & LatestVersion & _
                        ". New installation modules can be found in BWStats folder on ISA Server/Forefront TMG computer where you installed Bandwidth Splitter.</p>"
                    End If
                End If

                Session.Item("TopBlock") = TopBlock
            End If
            TopBlock = CStr(Session.Item("TopBlock"))

            If Session.Item("BottomBlock") Is Nothing Then
                ' BottomBlock footer element
                BottomBlock = "<div align='left' style='background-color:#AAAAAA;color:#FFFFFF;padding:4px;border:1px #DDDDDD solid; margin-top:20px'>" & _
                           "<table cellpadding='0' cellspacing='0' width='100%'>" & _
                           "<tr>" & _
                           "<td align='left'>© 2012 QUATALIX Software. All rights reserved.</td>" & _
                           "<td align='right'>BS Report Management v1.2</td>" & _
                           "</tr>" & _
                           "</table>" & _
                           "</div>"
                Session.Item("BottomBlock") = BottomBlock
            End If
            BottomBlock = CStr(Session.Item("BottomBlock"))
        End If

        ' Registered on every request, postbacks included, under a fixed key, so scripts.js is
        ' emitted once per page.
        ClientScript.RegisterStartupScript(Me.GetType(), "IncludeScripts", "<script language='JavaScript' src='scripts.js'></script>")

        ClientScript.RegisterHiddenField("myValidateErrorString", ValidateErrorString)
        ' Posts the scroll offsets back out unchanged so the next render can restore them; on a
        ' first request Form returns Nothing.
        ClientScript.RegisterHiddenField("myScrollLeft", Me.Page.Request.Form("myScrollLeft"))
        ClientScript.RegisterHiddenField("myScrollTop", Me.Page.Request.Form("myScrollTop"))
    End Sub
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' For example, /app/Reports.aspx gives the cookie name Reports.aspx.
        m_SortCookieName = Request.CurrentExecutionFilePath.Substring(Request.CurrentExecutionFilePath.LastIndexOf("/") + 1)

        If Not Me.IsPostBack Then

            ' Runs after Page_Init, so TopBlock and BottomBlock are already set when binding
            ' expressions are evaluated.
            Me.Page.DataBind()

            If Request.Cookies(m_SortCookieName) IsNot Nothing Then
                ' The cookie seeds the sort only on a first request; postbacks carry it in
                ' ViewState.
                ViewState.Item("SortExpr") = Request.Cookies(m_SortCookieName).Value
            End If
        End If
    End Sub

    ' Can be used to set focus right after       response.write
    Public Sub FocusControl(ByVal ctrl As Control)
        ' Only stored here; Page_PreRender emits the client ID, so a call from any event handler
        ' still takes effect.
        m_ctrlFocusControl = ctrl
    End Sub

    Public Sub ScrollIntoViewControl(ByVal ctrl As Control)
        m_ctrlScrollIntoView = ctrl
    End Sub

    ''' <summary>
    ''' Uses a fixed key, so only the first call in a request produces an alert. ErrorString is
    ''' placed inside the script literal as given.
    ''' </summary>
    Protected Sub PageIsInvalid(Optional ByVal ErrorString As String = ValidateErrorString)
        Dim strScript As String
        strScript = "<script language=""JavaScript""><!--" & vbNewLine
        strScript &= String.Format("alert(""{0}"");", ErrorString)
        strScript &= "//-->" & vbNewLine & "</script>"
        ClientScript.RegisterStartupScript(Me.GetType(), "ServerValidateFailed", strScript)
    End Sub

    Protected Sub ShowAlert(ByVal msg As String)
        Dim strScript As String
        strScript = "<script language=""JavaScript""><!--" & vbNewLine
        ' Backslashes are doubled first so the escapes added afterwards are not doubled again. For
        ' example a\b"c becomes a\\b\"c, and CRLF becomes \n. The fixed key means a second call in
        ' the same request is ignored.
        strScript &= String.Format("alert(""{0}"");", msg.Replace("\", "\\").Replace("""", "\""").Replace(vbCrLf, "\n"))
        strScript &= "//-->" & vbNewLine & "</script>"
        ClientScript.RegisterStartupScript(Me.GetType(), "ServerAlert", strScript)
    End Sub

    Protected Sub HandleClientEnter(ByVal ctrl As Control, ByVal btn As LinkButton)
        Dim strScript As String
        strScript = "<script language=""JavaScript""><!--" & vbNewLine
        ' On Enter (key code 13) in ctrl, clicks the LinkButton and returns false, cancelling the
        ' browser's default submit.
        strScript &= "myAttachEvent(document.getElementById('" & ctrl.ClientID & "'), 'onkeypress', function(evt) { if (evt.keyCode==13) { document.getElementById('" & btn.ClientID & "').click(); return false; } });"
        strScript &= "//-->" & vbNewLine & "</script>"
        ' The key includes the control's client ID, so several controls can each get their own
        ' Enter handler.
        Me.ClientScript.RegisterStartupScript(Me.GetType(), "HCE_" & ctrl.ClientID, strScript)
    End Sub


    ''' <summary>
    ''' Returns DefaultValue, Nothing unless given, when the browser sent no such cookie.
    ''' </summary>
    Protected Function GetCookie(ByVal CookieName As String, Optional ByVal DefaultValue As String = Nothing) As String
        If Request.Cookies(CookieName) IsNot Nothing Then
            Return Request.Cookies(CookieName).Value
        Else
            Return DefaultValue
        End If
    End Function

    Protected Sub SetCookie(ByVal CookieName As String, ByVal Value As String, ByVal ExpiresOn As DateTime)
        Response.Cookies(CookieName).Value = Value
        Response.Cookies(CookieName).Expires = ExpiresOn
    End Sub

    Protected Sub SetCookie(ByVal CookieName As String, ByVal Value As String)
        ' The default expiry is one month from now, on the server clock.
        SetCookie(CookieName, Value, DateTime.Now.AddMonths(1))
    End Sub

    Protected Sub RemoveCookie(ByVal CookieName As String)
        ' Keeps the value and sets an expiry a year in the past, so the browser drops the cookie.
        Response.Cookies(CookieName).Expires = DateTime.Now.AddYears(-1)
    End Sub


#End Region
#Region " Generate Unique ID "
    ''' <summary>
    ''' Values keep rising across requests for the life of the application domain and are never
    ''' reset.
    ''' </summary>
    Public Function GetNextZIndex() As Integer
        ZIndexCounter += 1
        Return ZIndexCounter
    End Function

#End Region

    ''' <summary>
    ''' Clicking the leading column toggles it: "Name ASC, Date DESC" with Name gives "Name DESC,
    ''' Date DESC". Any other column moves to the front as ASC and its old entry is removed: the
    ''' same expression with Date gives "Date ASC, Name ASC". With no sort yet, the result is "Name
    ''' ASC".
    ''' </summary>
    Public Sub OnSortColumnClick(ByVal ColumnName As String)
        If ViewState.Item("SortExpr") Is Nothing Then
            ViewState.Item("SortExpr") = ColumnName & " ASC"
        ElseIf CStr(ViewState.Item("SortExpr")).StartsWith(ColumnName & " ") Then
            If CStr(ViewState.Item("SortExpr")).StartsWith(ColumnName & " ASC") Then
                ' Mid keeps everything after "Name ASC". Here that starts at position 9, the
                ' comma, so the secondary keys survive.
                ViewState.Item("SortExpr") = ColumnName & " DESC" & Mid(CStr(ViewState.Item("SortExpr")), Len(ColumnName & " ASC") + 1)
            Else
                ViewState.Item("SortExpr") = ColumnName & " ASC" & Mid(CStr(ViewState.Item("SortExpr")), Len(ColumnName & " DESC") + 1)
            End If
        Else
            ' Only entries preceded by ", " are removed; a leading entry for this column was
            ' handled above.
            ViewState.Item("SortExpr") = CStr(ViewState.Item("SortExpr")).Replace(", " & ColumnName & " ASC", "")
            ViewState.Item("SortExpr") = CStr(ViewState.Item("SortExpr")).Replace(", " & ColumnName & " DESC", "")
            ViewState.Item("SortExpr") = ColumnName & " ASC, " & CStr(ViewState.Item("SortExpr"))
        End If
        ' Saved on every click with the one-month default expiry, so the order outlives the
        ' ViewState.
        SetCookie(m_SortCookieName, CStr(ViewState.Item("SortExpr")))
    End Sub

    ''' <summary>
    ''' Runs after event handlers, so FocusControl and ScrollIntoViewControl calls made in them are
    ''' included.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        If m_ctrlFocusControl IsNot Nothing Then
            ClientScript.RegisterHiddenField("myFocusedControl", m_ctrlFocusControl.ClientID)
        End If
        If m_ctrlScrollIntoView IsNot Nothing Then
            ClientScript.RegisterHiddenField("myScrollIntoViewControlId", m_ctrlScrollIntoView.ClientID)
        End If
    End Sub

End Class

''' <summary>
''' The .NET installer runs Install and Uninstall, reading settings from Context.Parameters.
''' </summary>
<RunInstaller(True)> Public Class MyInstaller
    Inherits Installer

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Used by Install when creating the application and by Uninstall when removing the pool.
    ''' </summary>
    Const myAppPoolName As String = "BWReports"

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    'Installer overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    Public Overrides Sub Install(ByVal stateSaver As IDictionary)
        MyBase.Install(stateSaver)

        Const targetVDirParam As String = "targetvdir"
        Const targetDirParam As String = "targetdir"
        Const targetSiteParam As String = "targetsite"

        Dim targetVDir As String = Context.Parameters(targetVDirParam)
        Dim targetDir As String = Context.Parameters(targetDirParam)
        Dim targetSite As String = Context.Parameters(targetSiteParam)

        Dim ProgramMenuFolder As String = Context.Parameters("ProgramMenuFolder")
        Dim DesktopFolder As String = Context.Parameters("DesktopFolder")

        ' Saved before validation, so Uninstall later reads the same site from savedState.
        stateSaver.Add("targetSite", targetSite)

        ' Surrounding slashes are stripped and backslashes become forward slashes: "/reports\sub/"
        ' becomes "reports/sub".
        targetVDir = targetVDir.Trim("/\".ToCharArray()).Replace("\"c, "/"c)

        ' A site path must look like /LM/W3SVC/1; anything else aborts the install.
        If targetSite Is Nothing OrElse Not targetSite.StartsWith("/LM/") Then Throw New Exception("Invalid target site name during install: '" & targetSite & "'")

        ' For example "/LM/W3SVC/1" with "reports" gives "W3SVC/1/ROOT/reports"; an empty vdir
        ' targets the site root.
        Dim targetDesc As String = targetSite.Substring("/LM/".Length) & "/ROOT"
        If targetVDir <> "" Then targetDesc &= "/" & targetVDir

        Dim appRoot As DirectoryEntry

        'Register asp.net with IIS 
        '----------------------------------------------------------------------------
        Dim objInfo As New ProcessStartInfo()

        Dim WinDir As String = Environment.GetEnvironmentVariable("SystemRoot")
        If Win32.Is64BitWindows() Then
            ' The tool path matches the OS bitness. The call waits for it to finish before IIS is
            ' configured.
            objInfo.FileName = Path.Combine(WinDir, "Microsoft.NET\Framework64\v2.0.50727\aspnet_regiis.exe")
        Else
            objInfo.FileName = Path.Combine(WinDir, "Microsoft.NET\Framework\v2.0.50727\aspnet_regiis.exe")
        End If
        objInfo.CreateNoWindow = True
        objInfo.UseShellExecute = False
        objInfo.Arguments = "-ir -enable"

        Dim proc As Process = Process.Start(objInfo)
        proc.WaitForExit()

        '----------------------------------------------------------------------------

        'Create the new app pool
        Dim vIis6AndHigher As Boolean = False
        Dim vInfo As New DirectoryEntry("IIS://localhost/W3SVC/Info")
        Try
            ' Any failure reading these properties leaves vIis6AndHigher False, so no application
            ' pool is created.
            Dim vIis6AndHigherVerNum As Integer = vInfo.Properties("MajorIIsVersionNumber").Value
            If vIis6AndHigherVerNum >= 6 Then
                Dim vIis5Isolated As Boolean = False
                Dim vService As New DirectoryEntry("IIS://localhost/W3SVC")
                Try
                    vIis5Isolated = vService.Properties("IIs5IsolationModeEnabled").Value
                Catch ex As Exception
                End Try
                ' A pool is used only on IIS 6 or later when IIS 5 isolation mode is off or
                ' unreadable.
                vIis6AndHigher = Not vIis5Isolated
            End If
        Catch ex As Exception
        End Try

        appRoot = New DirectoryEntry("IIS://localhost/" & targetDesc)
        If vIis6AndHigher Then

            Dim args(2) As Object
            args(0) = 2
            args(1) = myAppPoolName
            args(2) = True
            ' Creates the application in the pool named by myAppPoolName; the third argument asks
            ' IIS to create the pool if it is missing.
            appRoot.Invoke("AppCreate3", args)

        End If
        appRoot.Properties("AuthFlags").Value = 5
        ' Writes the property change to the IIS metabase.
        appRoot.CommitChanges()

        Dim WebAppURL As String = GetWebAppURL(targetSite, targetVDir)

        If Not Directory.Exists(Path.Combine(ProgramMenuFolder, "Bandwidth Splitter")) Then
            Directory.CreateDirectory(Path.Combine(ProgramMenuFolder, "Bandwidth Splitter"))
        End If

        ' Overwrites any existing shortcut; the [InternetShortcut] section with a URL line is the
        ' standard .url format.
        Dim ShortcutFile As New StreamWriter(Path.Combine(ProgramMenuFolder, "Bandwidth Splitter\Report Jobs and Generated Reports.url"), False)
        ShortcutFile.WriteLine("[InternetShortcut]")
        ShortcutFile.WriteLine("URL=" & WebAppURL)
        ShortcutFile.Close()

        ShortcutFile = New StreamWriter(Path.Combine(DesktopFolder, "Report Jobs and Generated Reports.url"), False)
        ShortcutFile.WriteLine("[InternetShortcut]")
        ShortcutFile.WriteLine("URL=" & WebAppURL)
        ShortcutFile.Close()

    End Sub

    ''' <summary>
    ''' Cleanup failures are mostly caught and ignored, so one failed step does not stop the rest.
    ''' </summary>
    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)

        Dim targetVDir As String = Context.Parameters("targetvdir")
        Dim targetDir As String = Context.Parameters("targetdir")
        Dim targetSite As String = Context.Parameters("targetsite")

        Dim ProgramMenuFolder As String = Context.Parameters("ProgramMenuFolder")
        Dim DesktopFolder As String = Context.Parameters("DesktopFolder")

        ' The site saved at install time replaces the targetsite parameter.
        targetSite = CType(savedState.Item("targetSite"), String)
        targetVDir = targetVDir.Trim("/\".ToCharArray()).Replace("\"c, "/"c)

        Dim targetDesc As String = Nothing
        If targetSite Is Nothing OrElse Not targetSite.StartsWith("/LM/") Then
            ' Reports the problem instead of throwing; targetDesc stays Nothing and IIS
            ' application removal is skipped.
            MsgBox("Invalid target site name during uninstall: '" & targetSite & "'", MsgBoxStyle.Critical)
        Else
            targetDesc = targetSite.Substring("/LM/".Length) & "/ROOT"
            If targetVDir <> "" Then targetDesc &= "/" & targetVDir
        End If

        Try
            File.Delete(Path.Combine(DesktopFolder, "Report Jobs and Generated Reports.url"))
            File.Delete(Path.Combine(ProgramMenuFolder, "Bandwidth Splitter\Report Jobs and Generated Reports.url"))
            ' The menu folder is removed only when nothing else is left in it.
            If Directory.GetFileSystemEntries(Path.Combine(ProgramMenuFolder, "Bandwidth Splitter")).Length = 0 Then
                Directory.Delete(Path.Combine(ProgramMenuFolder, "Bandwidth Splitter"))
            End If
        Catch ex As Exception
        End Try

        If Not targetDesc Is Nothing Then
            Dim vRoot As New DirectoryEntry("IIS://localhost/" & targetDesc)
            Try
                ' Removes the application definition first, then the virtual directory entry from
                ' its parent.
                vRoot.Invoke("AppDeleteRecursive", Nothing)
                vRoot.Parent.Children.Remove(vRoot)
            Catch ex As Exception
            End Try
        End If

        Dim vAppPoolContainerPath As String = "IIS://localhost/w3svc/AppPools"
        Try
            ' The pool is removed by name, whether or not Install created it.
            If (DirectoryEntry.Exists(vAppPoolContainerPath & "/" & myAppPoolName)) Then
                Dim vAppPoolContainer As New DirectoryEntry(vAppPoolContainerPath)
                vAppPoolContainer.Children.Remove(New DirectoryEntry(vAppPoolContainerPath & "/" & myAppPoolName))
            End If
        Catch ex As Exception
        End Try

        MyBase.Uninstall(savedState)
    End Sub

    Private Function GetWebAppURL(ByVal targetSite As String, ByVal targetVDir As String) As String

        Dim host As String = ""
        Dim port As String = "80"

        Dim vSite As New DirectoryEntry("IIS://localhost/" & targetSite.Substring("/LM/".Length))
        vSite.RefreshCache()

        If vSite.Properties.Contains("ServerBindings") Then
            Dim values As PropertyValueCollection = vSite.Properties("ServerBindings")
            If values.Count <> 0 Then
                Dim vBinding As String = CType(values.Item(0), String)

                Dim f As Integer = vBinding.IndexOf(":"c)
                Dim l As Integer = vBinding.LastIndexOf(":"c)
                If f <> -1 AndAlso l <> -1 Then
                    ' The port is the text between the first and last colons; with no bindings it
                    ' stays 80.
                    port = vBinding.Substring(f + 1, l - f - 1)
                End If

                If l <> -1 Then
                    host = vBinding.Substring(l + 1)
                End If

                ' With no host header, the IP part is used; "*" or an empty IP falls back to
                ' localhost.
                If host = "" AndAlso f <> -1 Then
                    host = vBinding.Substring(0, f)
                    If host = "*" Then host = ""
                End If
            End If
        End If

        If host = "" Then host = "localhost"

        Dim WebAppURL As String = "http://" & host
        ' Port 80 is left out, the default for http.
        If port <> "80" Then WebAppURL &= ":" & port
        WebAppURL &= "/"
        If targetVDir <> "" Then WebAppURL &= targetVDir & "/"
        Return WebAppURL
    End Function

End Class
