' Part of the stand-in for SAP Crystal Reports for .NET (see Engine.vb): what a report shows (its title, the
' formula values, the rows and those of its subreports) and the writers for the export formats the project
' asks for: PDF (through PDFsharp), RTF and, for CharacterSeparatedValues, the rows as CSV.

Namespace CrystalDecisions.CrystalReports.Engine

    ''' <summary>One report's or subreport's content, as text.</summary>
    Friend Class ReportText
        Friend Title As String
        Friend Formulas As New List(Of String)
        Friend Headings As String()
        Friend Rows As New List(Of String())

        ''' <summary>The report, then each of its subreports.</summary>
        Friend Shared Function Read(ByVal doc As ReportDocument) As List(Of ReportText)
            Dim parts As New List(Of ReportText) From {ReadOne(doc)}
            For Each s As Section In doc.ReportDefinition.Sections
                For Each o As SubreportObject In s.ReportObjects.OfType(Of SubreportObject)()
                    parts.Add(ReadOne(o.OpenSubreport(o.SubreportName)))
                Next
            Next
            Return parts
        End Function

        Private Shared Function ReadOne(ByVal doc As ReportDocument) As ReportText
            Dim r As New ReportText With {.Title = doc.Title}
            For Each f As FormulaFieldDefinition In doc.DataDefinition.FormulaFields
                Dim v As String = If(f.Text, "").Trim()
                If v.Length >= 2 AndAlso v.StartsWith("""") AndAlso v.EndsWith("""") Then v = v.Substring(1, v.Length - 2).Replace("""""", """")
                If v <> "" Then r.Formulas.Add(f.Name & ": " & v)
            Next
            Dim t As DataTable = doc.Rows()
            Dim cols As New List(Of DataColumn)
            Dim heads As New List(Of String)
            If doc.Columns = "" Then
                cols.AddRange(t.Columns.Cast(Of DataColumn)())
                heads.AddRange(cols.Select(Function(c) c.ColumnName))
            Else
                For Each c As String In doc.Columns.Split(","c)
                    Dim p As String() = c.Split(":"c)
                    Dim col As DataColumn = t.Columns(p(0).Trim())
                    If col Is Nothing Then Throw New ArgumentException("Report '" & doc.Title & "' lists the field " & p(0).Trim() & ", which its data lacks.")
                    cols.Add(col)
                    heads.Add(If(p.Length > 1, p(1).Trim(), col.ColumnName))
                Next
            End If
            r.Headings = heads.ToArray()
            For Each row As DataRow In t.Rows
                r.Rows.Add(cols.Select(Function(c) Cell(row(c))).ToArray())
            Next
            Return r
        End Function

        Private Shared Function Cell(ByVal v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            If TypeOf v Is Date Then Return CDate(v).ToString(If(CDate(v).TimeOfDay = TimeSpan.Zero, "d", "g"))
            If TypeOf v Is Decimal OrElse TypeOf v Is Double OrElse TypeOf v Is Single Then Return CDec(v).ToString("#,##0.00")
            Return v.ToString()
        End Function
    End Class

    ''' <summary>PDFsharp finds no fonts on Linux by itself: every face comes from the machine's DejaVu or
    ''' Liberation sans font (from any TrueType font where neither is there).</summary>
    Friend Class SansFontResolver
        Implements PdfSharp.Fonts.IFontResolver

        Friend Shared Sub Register()
            If PdfSharp.Fonts.GlobalFontSettings.FontResolver Is Nothing Then PdfSharp.Fonts.GlobalFontSettings.FontResolver = New SansFontResolver
        End Sub

        Public Function ResolveTypeface(ByVal familyName As String, ByVal bold As Boolean, ByVal italic As Boolean) As PdfSharp.Fonts.FontResolverInfo Implements PdfSharp.Fonts.IFontResolver.ResolveTypeface
            Return New PdfSharp.Fonts.FontResolverInfo(If(bold, "bold", "regular"))
        End Function

        Public Function GetFont(ByVal faceName As String) As Byte() Implements PdfSharp.Fonts.IFontResolver.GetFont
            Dim files As String() = Directory.GetFiles("/usr/share/fonts", "*.ttf", SearchOption.AllDirectories)
            Dim names As String() = If(faceName = "bold", {"DejaVuSans-Bold.ttf", "LiberationSans-Bold.ttf"}, {"DejaVuSans.ttf", "LiberationSans-Regular.ttf"})
            Dim found As String = names.Select(Function(n) files.FirstOrDefault(Function(f) Path.GetFileName(f) = n)).FirstOrDefault(Function(f) f IsNot Nothing)
            Return File.ReadAllBytes(If(found, files.First()))
        End Function
    End Class

    Friend Module ReportExport
        Friend Sub Write(ByVal doc As ReportDocument, ByVal format As ExportFormatType, ByVal fileName As String)
            Dim parts As List(Of ReportText) = ReportText.Read(doc)
            Select Case format
                Case ExportFormatType.PortableDocFormat : WritePdf(doc, parts, fileName)
                Case ExportFormatType.RichText : File.WriteAllText(fileName, Rtf(doc, parts), Encoding.ASCII)
                Case ExportFormatType.CharacterSeparatedValues : File.WriteAllText(fileName, Csv(parts(0)), Encoding.UTF8)
            End Select
        End Sub

        Private Function Csv(ByVal r As ReportText) As String
            Dim sb As New StringBuilder
            For Each line As String() In {r.Headings}.Concat(r.Rows)
                sb.AppendLine(String.Join(",", line.Select(Function(v) If(v.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0, """" & v.Replace("""", """""") & """", v))))
            Next
            Return sb.ToString()
        End Function

        Private Function RtfText(ByVal s As String) As String
            Dim sb As New StringBuilder
            For Each ch As Char In s
                Select Case ch
                    Case "\"c, "{"c, "}"c : sb.Append("\"c).Append(ch)
                    Case ControlChars.Lf : sb.Append("\line ")
                    Case ControlChars.Cr
                    Case Else
                        If AscW(ch) < 128 Then sb.Append(ch) Else sb.Append("\u" & CShort(AscW(ch) - If(AscW(ch) > 32767, 65536, 0)) & "?")
                End Select
            Next
            Return sb.ToString()
        End Function

        Private Function Rtf(ByVal doc As ReportDocument, ByVal parts As List(Of ReportText)) As String
            Dim m As PageMargins = doc.PrintOptions.PageMargins
            Dim a4 As Boolean = doc.PrintOptions.PaperSize = PaperSize.PaperA4, landscape As Boolean = doc.PrintOptions.PaperOrientation = PaperOrientation.Landscape
            Dim w As Integer = If(a4, 11906, 12240), h As Integer = If(a4, 16838, 15840)
            If landscape Then
                Dim x As Integer = w : w = h : h = x
            End If
            Dim sb As New StringBuilder("{\rtf1\ansi\deff0{\fonttbl{\f0\fswiss Arial;}}")
            sb.AppendFormat("\paperw{0}\paperh{1}\margl{2}\margr{3}\margt{4}\margb{5}{6}\fs18" & vbCrLf, w, h, m.leftMargin, m.rightMargin, m.topMargin, m.bottomMargin, If(landscape, "\landscape", ""))
            For Each r As ReportText In parts
                sb.Append("{\b\fs28 " & RtfText(r.Title) & "}\par" & vbCrLf)
                For Each f As String In r.Formulas
                    sb.Append(RtfText(f) & "\par" & vbCrLf)
                Next
                sb.Append("\par" & vbCrLf)
                Dim cw As Integer = (w - m.leftMargin - m.rightMargin) \ Math.Max(1, r.Headings.Length)
                For Each line As String() In {r.Headings}.Concat(r.Rows)
                    sb.Append("\trowd\trgaph60")
                    For i As Integer = 1 To line.Length
                        sb.Append("\cellx" & cw * i)
                    Next
                    sb.Append(If(line Is r.Headings, "\b ", "\b0 "))
                    For Each v As String In line
                        sb.Append("\intbl " & RtfText(v) & "\cell ")
                    Next
                    sb.Append("\row" & vbCrLf)
                Next
                sb.Append("\pard\b0\par" & vbCrLf)
            Next
            Return sb.Append("}").ToString()
        End Function

        Private Sub WritePdf(ByVal doc As ReportDocument, ByVal parts As List(Of ReportText), ByVal fileName As String)
            SansFontResolver.Register()
            Dim m As PageMargins = doc.PrintOptions.PageMargins
            Dim font As New XFont("Arial", 8), bold As New XFont("Arial", 8, XFontStyleEx.Bold), big As New XFont("Arial", 14, XFontStyleEx.Bold)
            Dim pdf As New PdfDocument
            pdf.Info.Title = parts(0).Title
            Dim g As XGraphics = Nothing, page As PdfPage = Nothing, y As Double
            Dim left As Double = m.leftMargin / 20, top As Double = m.topMargin / 20
            Dim NewPage = Sub()
                              If g IsNot Nothing Then g.Dispose()
                              page = pdf.AddPage()
                              page.Size = If(doc.PrintOptions.PaperSize = PaperSize.PaperA4, PdfSharp.PageSize.A4, PdfSharp.PageSize.Letter)
                              If doc.PrintOptions.PaperOrientation = PaperOrientation.Landscape Then page.Orientation = PdfSharp.PageOrientation.Landscape
                              g = XGraphics.FromPdfPage(page)
                              y = top
                          End Sub
            Dim Line = Sub(cells As String(), f As XFont)
                           Dim cw As Double = (page.Width.Point - left - m.rightMargin / 20) / Math.Max(1, cells.Length)
                           If y + 11 > page.Height.Point - m.bottomMargin / 20 Then NewPage()
                           For i As Integer = 0 To cells.Length - 1
                               Dim s As String = cells(i)
                               While s.Length > 0 AndAlso g.MeasureString(s, f).Width > cw - 4
                                   s = s.Substring(0, s.Length - 1)
                               End While
                               g.DrawString(s, f, XBrushes.Black, left + i * cw, y + 8)
                           Next
                           y += 11
                       End Sub
            NewPage()
            For Each r As ReportText In parts
                If y + 40 > page.Height.Point - m.bottomMargin / 20 Then NewPage()
                g.DrawString(r.Title, big, XBrushes.Black, left, y + 14)
                y += 22
                For Each f As String In r.Formulas
                    Line({f}, font)
                Next
                y += 6
                Line(r.Headings, bold)
                For Each row As String() In r.Rows
                    If y + 11 > page.Height.Point - m.bottomMargin / 20 Then
                        NewPage()
                        Line(r.Headings, bold)
                    End If
                    Line(row, font)
                Next
                y += 14
            Next
            g.Dispose()
            pdf.Save(fileName)
        End Sub
    End Module

End Namespace
