' Sends a finished report by e-mail as one MHTML attachment. SendReport checks the SMTP settings,
' then gets the report record and its HTML plus images. It writes the images and a rewritten HTML
' page into a new temp folder, and CDO bundles them into an .mht file that SmtpClient sends.
' Afterwards the folder is deleted, or failing that each file that was recorded.
Option Strict On

Imports System.Configuration
Imports System.Collections
Imports System.IO
Imports System.Text

Class MyMail

    Const cdoSendUsingPort As Integer = 2

    Const cdoAnonymous As Integer = 0 'Do not authenticate
    Const cdoBasic As Integer = 1     'basic (clear-text) authentication

    Public Shared Sub SendReport(ByVal ReportId As Integer, ByVal Recipients As String)

        ' Both settings are checked before anything is written to disk, so a missing value throws
        ' MyException and leaves nothing to clean up.
        If Configuration.SmtpServer = "" Then
            Throw New MyException("Can't send report via e-mail because SMTP server is not configured.")
        End If
        If Configuration.SmtpFrom = "" Then
            Throw New MyException("Can't send report via e-mail because 'From' address is not configured.")
        End If

        Dim r As Report = Functions.GetCompletedReport(ReportId)
        Dim img() As ReportImage = Nothing
        ' The image loop below reads img.Length, so this call must leave img set to an array.
        Dim html As String = ReportPresentation.GetReportHtml(ReportId, img)

        ' MailMessage expects comma-separated addresses, so a list such as "a;b" is passed as
        ' "a,b".
        Dim m As New System.Net.Mail.MailMessage(Configuration.SmtpFrom, Recipients.Replace(";"c, ","c))
        ' PeriodTo is treated as an exclusive end, so one day is subtracted to show the last day
        ' actually covered.
        m.Subject = String.Format("Report ""{0}"" ({1} - {2})", _
                r.ReportJobName, r.PeriodFrom.ToShortDateString(), r.PeriodTo.AddDays(-1).ToShortDateString())

        Dim tempDir As String = System.IO.Path.GetTempPath()
        If tempDir.Chars(tempDir.Length - 1) <> "\"c Then
            tempDir &= "\"
        End If
        ' A GUID subfolder keeps concurrent sends from overwriting each other's Img_ and Report_
        ' files.
        tempDir &= System.Guid.NewGuid().ToString() & "\"
        Directory.CreateDirectory(tempDir)

        ' Records every file written, so the Finally block can delete them one by one if the
        ' folder cannot be removed.
        Dim collectedFiles As New ArrayList()

        Try

            'Save images
            For n As Integer = 0 To img.Length - 1
                ' Image n is saved as Img_n plus its extension, the same name the HTML rewrite
                ' below inserts for placeholder {Imgn}.
                Dim fileName As String = "Img_" & n & img(n).GetFileExtension()
                Dim filePath As String = tempDir & fileName

                Dim f As New FileStream(filePath, FileMode.Create)
                f.Write(img(n).ImgBuffer, 0, img(n).ImgBuffer.Length)
                f.Close()

                collectedFiles.Add(filePath)
            Next

            ' Transform html
            Dim sb As New StringBuilder()
            Dim i As Integer = 0
            ' Each {ImgN} with a numeric N becomes Img_N plus img(N)'s extension. For a
            ' non-numeric tag or one with no closing brace, the text through "{Img" is copied
            ' unchanged and the scan resumes after it, so the loop always advances.
            Do While i < html.Length
                Dim tagStart As Integer = html.IndexOf("{Img", i)
                If tagStart <> -1 Then
                    Dim tagValueStart As Integer = tagStart + "{Img".Length
                    Dim tagEnd As Integer = html.IndexOf("}", tagValueStart)
                    If tagEnd <> -1 Then
                        Dim sImgId As String = html.Substring(tagValueStart, tagEnd - tagValueStart)
                        If IsNumeric(sImgId) Then
                            Dim n As Integer = CInt(sImgId)
                            sb.Append(html, i, tagStart - i)
                            sb.Append("Img_" & n & img(n).GetFileExtension())
                            i = tagEnd + "}".Length
                        Else
                            sb.Append(html, i, tagValueStart - i)
                            i = tagValueStart
                        End If
                    Else
                        sb.Append(html, i, tagValueStart - i)
                        i = tagValueStart
                    End If
                Else
                    ' When no further tag exists, the rest of the text is copied and the loop
                    ' ends.
                    sb.Append(html, i, html.Length - i)
                    i = html.Length
                End If
            Loop
            html = sb.ToString()

            ' Save html
            Dim htmFilePath As String = tempDir & "Report_" & ReportId & ".htm"
            Dim sw As New StreamWriter(htmFilePath, False, Encoding.UTF8)
            sw.Write(html)
            sw.Close()

            collectedFiles.Add(htmFilePath)

            ' Save mht
            Dim msg As New CDO.Message
            msg.AutoGenerateTextBody = False
            ' CDO loads the page by file URL, so the relative Img_ names resolve to files in the
            ' temp folder and are embedded in the MHTML.
            msg.CreateMHTMLBody("file://" & htmFilePath)

            Dim fname As String = String.Format("{0}_({1}-{2}).mht", _
                r.ReportJobName, r.PeriodFrom.ToShortDateString(), r.PeriodTo.AddDays(-1).ToShortDateString())
            ' The job name and the locale's short date format may contain characters Windows
            ' forbids in file names, so these are replaced or dropped.
            fname = fname.Replace("/"c, "_"c)
            fname = fname.Replace("\"c, "_"c)
            fname = fname.Replace("|"c, "_"c)
            fname = fname.Replace("""", "")
            fname = fname.Replace("<"c, "_"c)
            fname = fname.Replace(">"c, "_"c)
            fname = fname.Replace(":"c, "_"c)
            fname = fname.Replace("*"c, "_"c)
            fname = fname.Replace("?", "")
            fname = fname.Replace(" "c, "_"c)

            Dim mhtmlFilePath As String = tempDir & fname

            Dim strm As ADODB.Stream = msg.GetStream()
            strm.SaveToFile(mhtmlFilePath)
            strm.Close()

            collectedFiles.Add(mhtmlFilePath)

            ' Send e-mail
            strm = Nothing
            msg = Nothing

            m.Attachments.Add(New System.Net.Mail.Attachment(mhtmlFilePath))
            m.IsBodyHtml = False
            m.BodyEncoding = Encoding.UTF8
            m.Body = vbCrLf + "Report is attached."

            Dim smtp As New System.Net.Mail.SmtpClient(Configuration.SmtpServer, Configuration.SmtpPort)
            ' Credentials are set only when a username is configured; otherwise the client sends
            ' without them.
            If Configuration.SmtpUsername <> "" Then
                smtp.Credentials = New System.Net.NetworkCredential(Configuration.SmtpUsername, Configuration.SmtpPassword)
            End If
            smtp.Send(m)

        Finally

            ' Release the attachment's file handle before cleaning up
            m.Dispose()

            Try
                ' Errors here are swallowed, so a failed cleanup never replaces an exception from
                ' the send.
                Directory.Delete(tempDir, True)
            Catch ex As Exception
                For Each f As String In collectedFiles
                    Try
                        File.Delete(f)
                    Catch exc As Exception
                    End Try
                Next
            End Try

        End Try

    End Sub

End Class
