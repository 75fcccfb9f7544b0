''' <summary>
''' A DataList that still renders its header when it has no items, as ASP.NET does on Windows;
''' Mono renders nothing then, which would hide the "no items" rows the pages keep in their headers.
''' </summary>
Public Class HeaderDataList
    Inherits DataList

    Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
        If Items.Count = 0 AndAlso Controls.Count > 0 Then
            writer.Write("<tr><td>")
            For Each child As Control In Controls(0).Controls
                child.RenderControl(writer)
            Next
            writer.Write("</td></tr>")
        Else
            MyBase.RenderContents(writer)
        End If
    End Sub
End Class
