Imports System.Text

Public Class ViewReport
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Numeric ReportId without a numeric ImageId returns the rewritten report HTML; with a numeric
    ''' ImageId it returns that image's bytes; otherwise the response is empty.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ReportId As String = Request.QueryString("ReportId")
        If IsNumeric(ReportId) Then
            Dim ImageId As String = Request.QueryString("ImageId")
            If Not IsNumeric(ImageId) Then
                Dim Images() As ReportImage = Nothing
                Dim ReportHtml As String = RemotingClient.GetReportingServiceAgent.GetReportHtml(ReportId, Images)
                'Put the images in the session state. 
                'They'll be helpful when we'll be serving them up after a call of: yourpage.aspx?ReportId=<some_report_id>&ImageId=<some_image_id> 
                Session.Item("Report_" & ReportId & "_Images") = Images

                Dim ReportHtmlAnalyser As StringBuilder = New StringBuilder

                'Parse the Report HTML for image references like {Img0}, and replace them with references to this very page   
                'The reference URL shall look like: yourpage.aspx?ReportId=<some_report_id>&ImageId=<some_image_id> 
                Dim pos As Integer = 0
                ' Example: with ReportId=5, "a{Img2}b" becomes
                ' "aViewReport.aspx?ReportId=5&ImageId=2b".
                Do While pos < ReportHtml.Length
                    Dim i As Integer = ReportHtml.IndexOf("{Img", pos)
                    If i <> -1 Then
                        Dim j As Integer = i + "{Img".Length
                        Dim k As Integer = ReportHtml.IndexOf("}", j)
                        If k <> -1 Then
                            Dim sImgId As String = ReportHtml.Substring(j, k - j)
                            If IsNumeric(sImgId) Then
                                Dim imgId As Integer = CInt(sImgId)
                                ' Copies the text before the marker; the marker itself is
                                ' replaced, not copied.
                                ReportHtmlAnalyser.Append(ReportHtml, pos, i - pos)
                                ReportHtmlAnalyser.Append("ViewReport.aspx?ReportId=" & ReportId & "&ImageId=" & imgId)
                                pos = k + "}".Length
                            Else
                                ' Non-numeric content keeps "{Img" literally and resumes just
                                ' after it, so a marker nested inside is still found.
                                ReportHtmlAnalyser.Append(ReportHtml, pos, j - pos)
                                pos = j
                            End If
                        Else
                            ' Without a closing brace no later marker can complete, so the
                            ' remainder is copied by the final branch.
                            ReportHtmlAnalyser.Append(ReportHtml, pos, j - pos)
                            pos = j
                        End If
                    Else
                        ReportHtmlAnalyser.Append(ReportHtml, pos, ReportHtml.Length - pos)
                        pos = ReportHtml.Length
                    End If
                Loop

                ReportHtml = ReportHtmlAnalyser.ToString()

                Response.ContentType = "text/html"
                Response.Output.Write(ReportHtml)
            Else
                ' The session may have expired or be new, so the report is fetched again only to
                ' rebuild the images; its HTML is discarded.
                Dim Images() As ReportImage = Session.Item("Report_" & ReportId & "_Images")
                If Images Is Nothing Then
                    RemotingClient.GetReportingServiceAgent.GetReportHtml(ReportId, Images)
                    Session.Item("Report_" & ReportId & "_Images") = Images
                End If

                'Much like above, just put the correct image in the response, and there you're go. Try yourpage.aspx?ReportId=<some_report_id>&ImageId=<some_image_id> 
                Dim ImageIndex As Integer
                ' Ids like "1.5" pass IsNumeric but fail TryParse; they, out-of-range ids and a
                ' missing image list all get 404.
                If Images IsNot Nothing AndAlso Integer.TryParse(ImageId, ImageIndex) AndAlso ImageIndex >= 0 AndAlso ImageIndex < Images.Length Then
                    Dim Img As ReportImage = Images(ImageIndex)
                    Response.ContentType = Img.GetMimeType()
                    Response.OutputStream.Write(Img.ImgBuffer, 0, Img.ImgBuffer.Length)
                Else
                    Response.StatusCode = 404
                End If
            End If
        End If

        ' Stops the page from rendering anything after the written output.
        Response.End()
    End Sub
End Class
