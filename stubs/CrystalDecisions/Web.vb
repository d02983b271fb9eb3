' Stand-in for CrystalDecisions.Web (SAP Crystal Reports for .NET, not served here): the report viewer control.
' It shows the report it is given (title, formula values, rows and subreports, see Engine.vb) as HTML on one
' page, with a refresh link (raising ReportRefresh) and a print link where the toolbar has those buttons.
Namespace CrystalDecisions.Web

    Public Enum ToolPanelViewType
        None = 0
    End Enum

    Public Class NavigateEventArgs
        Inherits EventArgs
    End Class

    Public Class ViewerEventArgs
        Inherits EventArgs
    End Class

    Public Class CrystalReportViewer
        Inherits WebControl
        Implements IPostBackEventHandler

        Private _zoom As Integer = 100
        Public Property ReportSource As Object
        Public Property DisplayToolbar As Boolean = True
        Public Property DisplayStatusbar As Boolean = True
        Public Property EnableDrillDown As Boolean = True
        Public Property ToolPanelView As ToolPanelViewType
        Public Property HasPrintButton As Boolean = True
        Public Property HasExportButton As Boolean = True
        Public Property HasRefreshButton As Boolean = True
        Public Property HasDrillUpButton As Boolean = True
        Public Property HasDrilldownTabs As Boolean = True
        Public Property HasSearchButton As Boolean = True
        Public Property HasGotoPageButton As Boolean = True
        Public Property HasPageNavigationButtons As Boolean = True
        Public Property HasZoomFactorList As Boolean = True

        ''' <summary>Not raised: the report is shown on one page.</summary>
        Public Event Navigate As EventHandler(Of NavigateEventArgs)
        Public Event ReportRefresh As EventHandler(Of ViewerEventArgs)

        ''' <summary>Zoom in percent.</summary>
        Public Sub Zoom(ByVal zoomLevel As Integer)
            _zoom = zoomLevel
        End Sub

        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            RaiseEvent ReportRefresh(Me, New ViewerEventArgs)
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID)
            writer.AddStyleAttribute("zoom", _zoom & "%")
            writer.RenderBeginTag(HtmlTextWriterTag.Div)
            If DisplayToolbar Then
                If HasRefreshButton AndAlso Page IsNot Nothing Then writer.Write("<a href=""" & Page.ClientScript.GetPostBackClientHyperlink(Me, "refresh") & """>Refresh</a> ")
                If HasPrintButton Then writer.Write("<a href=""javascript:window.print()"">Print</a>")
            End If
            Dim doc As CrystalReports.Engine.ReportDocument = TryCast(ReportSource, CrystalReports.Engine.ReportDocument)
            If doc IsNot Nothing AndAlso doc.ReportSource IsNot Nothing Then
                Dim parts As New List(Of CrystalReports.Engine.ReportText)
                Try
                    parts = CrystalReports.Engine.ReportText.Read(doc)
                Catch ex As Exception
                    writer.Write("<p>" & HttpUtility.HtmlEncode(ex.Message) & "</p>")
                End Try
                For Each r In parts
                    writer.Write("<h3>" & HttpUtility.HtmlEncode(r.Title) & "</h3>")
                    For Each f As String In r.Formulas
                        writer.Write(HttpUtility.HtmlEncode(f) & "<br />")
                    Next
                    writer.Write("<table border=""1"" cellspacing=""0"" cellpadding=""2"">")
                    For Each row As String() In {r.Headings}.Concat(r.Rows)
                        Dim tag As String = If(row Is r.Headings, "th", "td")
                        writer.Write("<tr>" & String.Concat(row.Select(Function(v) "<" & tag & ">" & HttpUtility.HtmlEncode(v) & "</" & tag & ">")) & "</tr>")
                    Next
                    writer.Write("</table>")
                    If DisplayStatusbar Then writer.Write("<p>Records: " & r.Rows.Count & "</p>")
                Next
            End If
            writer.RenderEndTag()
        End Sub
    End Class

End Namespace
