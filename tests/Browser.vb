Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' A browser session against the hosted web front (http://127.0.0.1:8080/): keeps cookies, and
''' posts a page back as its form would, with __EVENTTARGET for link buttons and the form's inputs.
''' </summary>
Public Class Browser
    Public Const Root As String = "http://127.0.0.1:8080/"
    Public ReadOnly Cookies As New Dictionary(Of String, String)
    Public Html As String
    Public Url As Uri
    Public Status As Integer

    Public Function [Get](ByVal path As String) As String
        Return Send(New Uri(New Uri(Root), path), Nothing)
    End Function

    ''' <summary>Posts the current page back as a click on the link button whose name ends with $idSuffix in the part of the page after marker.</summary>
    Public Function Click(ByVal marker As String, ByVal idSuffix As String, Optional ByVal fields As Dictionary(Of String, String) = Nothing) As String
        ' From the start of the list table (job or report row) that holds the marker.
        Dim at As Integer = Html.IndexOf(marker)
        If at < 0 Then Throw New ArgumentException("no " & marker)
        Dim part As String = Html.Substring(Math.Max(0, Html.LastIndexOf("<table class=""list"">", at)))
        Dim m As Match = Regex.Match(part, "(?:__doPostBack\(&#39;|WebForm_PostBackOptions\(&quot;)([^&]*?\$?" & Regex.Escape(idSuffix) & ")&")
        If Not m.Success Then Throw New ArgumentException("no " & idSuffix & " after " & marker)
        Return PostBack(m.Groups(1).Value, fields)
    End Function

    ''' <summary>Posts the form back; eventTarget is a control's name, or a submit button's name with a leading "!".</summary>
    Public Function PostBack(ByVal eventTarget As String, Optional ByVal fields As Dictionary(Of String, String) = Nothing) As String
        Dim form As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(Html, "<input[^>]*>")
            Dim attr = Function(attribute As String) Regex.Match(input.Value, "\s" & attribute & "=""([^""]*)""").Groups(1).Value
            Dim type As String = attr("type"), name As String = WebUtility.HtmlDecode(attr("name"))
            If name = "" OrElse input.Value.Contains("disabled=") OrElse type = "submit" OrElse type = "image" Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not input.Value.Contains("checked=") Then Continue For
            form(name) = WebUtility.HtmlDecode(If(type = "checkbox" AndAlso attr("value") = "", "on", attr("value")))
        Next
        For Each sel As Match In Regex.Matches(Html, "<select[^>]*name=""([^""]*)""([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            If sel.Groups(2).Value.Contains("disabled=") Then Continue For
            Dim options As MatchCollection = Regex.Matches(sel.Groups(3).Value, "<option( selected=""selected"")? value=""([^""]*)""")
            Dim chosen As Match = options.Cast(Of Match)().FirstOrDefault(Function(o) o.Groups(1).Success)
            If chosen Is Nothing AndAlso options.Count > 0 Then chosen = options(0)
            If chosen IsNot Nothing Then form(WebUtility.HtmlDecode(sel.Groups(1).Value)) = WebUtility.HtmlDecode(chosen.Groups(2).Value)
        Next
        If eventTarget.StartsWith("!") Then
            form(eventTarget.Substring(1)) = "x"
            eventTarget = ""
        End If
        form("__EVENTTARGET") = eventTarget
        form("__EVENTARGUMENT") = ""
        If fields IsNot Nothing Then
            For Each f In fields
                If f.Value Is Nothing Then form.Remove(f.Key) Else form(f.Key) = f.Value
            Next
        End If
        Dim action As String = WebUtility.HtmlDecode(Regex.Match(Html, "<form[^>]*action=""([^""]*)""").Groups(1).Value)
        Dim body As String = String.Join("&", form.Select(Function(f) WebUtility.UrlEncode(f.Key) & "=" & WebUtility.UrlEncode(f.Value)))
        Return Send(New Uri(Url, action), body)
    End Function

    Private Function Send(ByVal target As Uri, ByVal body As String) As String
        Do
            Dim request As HttpWebRequest = CType(WebRequest.Create(target), HttpWebRequest)
            request.AllowAutoRedirect = False
            request.Timeout = 120000
            If Cookies.Count > 0 Then request.Headers("Cookie") = String.Join("; ", Cookies.Select(Function(c) c.Key & "=" & c.Value))
            If body IsNot Nothing Then
                request.Method = "POST"
                request.ContentType = "application/x-www-form-urlencoded"
                Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(body)
                request.GetRequestStream().Write(bytes, 0, bytes.Length)
            End If
            Dim response As HttpWebResponse
            Try
                response = CType(request.GetResponse(), HttpWebResponse)
            Catch ex As WebException When ex.Response IsNot Nothing
                response = CType(ex.Response, HttpWebResponse)
            End Try
            Using response
                ' Set-Cookie values may hold commas (the sort expression does), so the joined
                ' header is split only where a new name= starts.
                If response.Headers("Set-Cookie") IsNot Nothing Then
                    For Each setCookie As String In Regex.Split(response.Headers("Set-Cookie"), ",(?=\s*[^;,=\s]+=)")
                        Dim pair As String = setCookie.Split(";"c)(0).Trim()
                        Dim name As String = pair.Substring(0, pair.IndexOf("="c))
                        If setCookie.Contains("expires=") AndAlso DateTime.Parse(Regex.Match(setCookie, "expires=[^,]*, ([^;]*)").Groups(1).Value.Replace("-", " ")) < Date.Now Then
                            Cookies.Remove(name)
                        Else
                            Cookies(name) = pair.Substring(pair.IndexOf("="c) + 1)
                        End If
                    Next
                End If
                Status = CInt(response.StatusCode)
                Url = target
                Html = New IO.StreamReader(response.GetResponseStream()).ReadToEnd()
                If Status < 300 OrElse Status >= 400 Then Return Html
                target = New Uri(target, response.Headers("Location"))
                body = Nothing
            End Using
        Loop
    End Function

    ''' <summary>The value of a cookie the site set.</summary>
    Public Function Cookie(ByVal name As String) As String
        Return If(Cookies.ContainsKey(name), Cookies(name), Nothing)
    End Function
End Class
