' Stand-in for the Windows COM libraries CDO (Collaboration Data Objects, CDO.Message) and
' ADODB (ADODB.Stream), which do not exist outside Windows. Only the members MyMail calls are
' here. CreateMHTMLBody really builds a MIME multipart/related (MHTML) web archive: the saved
' page plus every image it references from the same folder, base64-encoded.
Imports System.IO
Imports System.Text

Namespace CDO
    Public Class Message
        Public AutoGenerateTextBody As Boolean = True
        Private m_Mhtml As String

        ''' <summary>Reads the page at url (file://) and packs it with the images it references.</summary>
        Public Sub CreateMHTMLBody(ByVal url As String)
            Dim path As String = url
            If path.StartsWith("file://") Then path = path.Substring("file://".Length)
            path = path.Replace("\"c, System.IO.Path.DirectorySeparatorChar)
            Dim html As String = File.ReadAllText(path, Encoding.UTF8)
            Dim dir As String = System.IO.Path.GetDirectoryName(path)
            Dim boundary As String = "----=_NextPart_" & Guid.NewGuid().ToString("N")
            Dim sb As New StringBuilder()
            sb.Append("MIME-Version: 1.0" & vbCrLf)
            sb.Append("Content-Type: multipart/related; type=""text/html""; boundary=""" & boundary & """" & vbCrLf & vbCrLf)
            sb.Append("This is a multi-part message in MIME format." & vbCrLf & vbCrLf)
            AppendPart(sb, boundary, "text/html; charset=""utf-8""", url, Encoding.UTF8.GetBytes(html))
            Dim seen As New ArrayList()
            For Each m As RegularExpressions.Match In RegularExpressions.Regex.Matches(html, "src\s*=\s*[""']?([^""'\s>]+)", RegularExpressions.RegexOptions.IgnoreCase)
                Dim name As String = m.Groups(1).Value
                Dim filePath As String = System.IO.Path.Combine(dir, name)
                If seen.Contains(name) OrElse Not File.Exists(filePath) Then Continue For
                seen.Add(name)
                AppendPart(sb, boundary, System.Web.MimeMapping.GetMimeMapping(name), name, File.ReadAllBytes(filePath))
            Next
            sb.Append("--" & boundary & "--" & vbCrLf)
            m_Mhtml = sb.ToString()
        End Sub

        Private Shared Sub AppendPart(ByVal sb As StringBuilder, ByVal boundary As String, ByVal contentType As String, ByVal location As String, ByVal data As Byte())
            sb.Append("--" & boundary & vbCrLf)
            sb.Append("Content-Type: " & contentType & vbCrLf)
            sb.Append("Content-Transfer-Encoding: base64" & vbCrLf)
            sb.Append("Content-Location: " & location & vbCrLf & vbCrLf)
            sb.Append(Convert.ToBase64String(data, Base64FormattingOptions.InsertLineBreaks) & vbCrLf & vbCrLf)
        End Sub

        Public Function GetStream() As ADODB.Stream
            Return New ADODB.Stream(m_Mhtml)
        End Function
    End Class
End Namespace

Namespace ADODB
    Public Class Stream
        Private m_Text As String

        Friend Sub New(ByVal text As String)
            m_Text = text
        End Sub

        Public Sub SaveToFile(ByVal FileName As String)
            File.WriteAllText(FileName, m_Text, New UTF8Encoding(False))
        End Sub

        Public Sub Close()
            m_Text = Nothing
        End Sub
    End Class
End Namespace
