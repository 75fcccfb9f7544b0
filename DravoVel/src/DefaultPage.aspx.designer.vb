Partial Public Class DefaultPage

    '''<summary>
    '''Form1 control.
    '''</summary>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''ReportJobsDataList control.
    '''</summary>
    Protected WithEvents ReportJobsDataList As Global.System.Web.UI.WebControls.DataList
End Class
