' Stand-in for CrystalDecisions.CrystalReports.Engine (SAP Crystal Reports for .NET, not served here). It is no
' report renderer: a ReportDocument loads a small text report definition (format below), keeps the formula
' fields, selection formulas, log-on info, print options and data source the code sets, reads the report's
' rows (from the data source the code hands it, else with the definition's query on the company database it
' was logged on to), keeps those its selection formulas pass, and writes the title, the formula values and
' the rows to PDF, RTF or CSV (ReportExport.vb) or hands them to the viewer (Web.vb).
'
' Report file (.rpt) format: UTF-8 text, one "Key=Value" a line; blank lines and lines starting with ";" are
' skipped. Keys:
'   Title=Project List                   the report's title (default: the file's name)
'   Table=Report_DataTable               a table the report reads (one line each); {Table.Field} names a field
'   Query=SELECT ...                     the SQL run on the company database when the code hands no data source
'   Columns=PROJNO:Project No,PROJNAME   what it lists: field[:heading], in order (default: every column)
'   Selection={project.status}="Active"  its own record selection formula
'   GroupSelection=...                   its group selection formula (a condition on the rows' fields)
'   Formula.CurrentDate=""               a formula field and its text (one line each); report.vb fills those it
'                                        knows by name (CurrentDate, ReportFilters, Lbl_...) and the export shows them
'   Paper=A4                             Letter (default) or A4
'   Orientation=Landscape                Portrait (default) or Landscape
'   Subreport=Invoice Lines              a subreport, defined in "Invoice Lines.rpt" beside this file
' Selection formulas take Crystal's plain forms: {Table.Field}, {@Formula}, "text" or 'text', numbers,
' Date(y,m,d), IsNull({...}), = <> < > <= >=, IN [...], LIKE, AND, OR, NOT and parentheses.
Namespace CrystalDecisions.CrystalReports.Engine

    Public Class ReportDocument
        Implements IDisposable

        Private _source As DataView
        Private _loaded As Boolean
        Friend Title As String = ""
        Friend Query As String = ""
        Friend Columns As String = ""

        Public ReadOnly Property FilePath As String = ""
        Public ReadOnly Property DataDefinition As New DataDefinition
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property ReportDefinition As New ReportDefinition
        Public ReadOnly Property PrintOptions As New PrintOptions

        Public Property RecordSelectionFormula As String
            Get
                Return DataDefinition.RecordSelectionFormula
            End Get
            Set(ByVal value As String)
                DataDefinition.RecordSelectionFormula = value
            End Set
        End Property

        ''' <summary>The document itself while it is loaded, Nothing once closed.</summary>
        Public ReadOnly Property ReportSource As Object
            Get
                Return If(_loaded, Me, Nothing)
            End Get
        End Property

        Public Sub Load(ByVal filename As String)
            If Not File.Exists(filename) Then Throw New FileNotFoundException("Report file not found: " & filename, filename)
            _FilePath = filename
            Title = Path.GetFileNameWithoutExtension(filename)
            For Each line As String In File.ReadAllLines(filename)
                Dim i As Integer = line.IndexOf("="c)
                If i < 1 OrElse line.TrimStart().StartsWith(";") Then Continue For
                Dim key As String = line.Substring(0, i).Trim(), value As String = line.Substring(i + 1).Trim()
                Select Case key.ToLowerInvariant()
                    Case "title" : Title = value
                    Case "table" : Database.Tables.Add(New Table With {.Name = value})
                    Case "query" : Query = value
                    Case "columns" : Columns = value
                    Case "selection" : DataDefinition.RecordSelectionFormula = value
                    Case "groupselection" : DataDefinition.GroupSelectionFormula = value
                    Case "paper" : PrintOptions.PaperSize = If(value.ToUpperInvariant() = "A4", PaperSize.PaperA4, PaperSize.PaperLetter)
                    Case "orientation" : PrintOptions.PaperOrientation = If(value.ToLowerInvariant() = "landscape", PaperOrientation.Landscape, PaperOrientation.Portrait)
                    Case "subreport"
                        ReportDefinition.Sections(0).ReportObjects.Add(New SubreportObject(value, Path.Combine(Path.GetDirectoryName(filename), value & ".rpt")))
                    Case Else
                        If key.StartsWith("formula.", StringComparison.OrdinalIgnoreCase) Then DataDefinition.FormulaFields(key.Substring(8)).Text = value
                End Select
            Next
            _loaded = True
        End Sub

        Public Sub SetDataSource(ByVal dataSource As DataView)
            _source = dataSource
        End Sub

        ''' <summary>Opens the company database the report is logged on to, when it reads its rows from there.</summary>
        Public Sub VerifyDatabase()
            If _source Is Nothing AndAlso Query <> "" Then
                Using cn As New SqlConnection(ConnectionString())
                    cn.Open()
                End Using
            End If
        End Sub

        Public Sub Export(ByVal options As ExportOptions)
            ExportToDisk(options.ExportFormatType, DirectCast(options.ExportDestinationOptions, DiskFileDestinationOptions).DiskFileName)
        End Sub

        Public Sub ExportToDisk(ByVal formatType As ExportFormatType, ByVal fileName As String)
            ReportExport.Write(Me, formatType, fileName)
        End Sub

        Public Sub Close()
            _loaded = False
            _source = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Private Function ConnectionString() As String
            Dim ci As ConnectionInfo = Database.Tables.Where(Function(t) t.LogOnInfo IsNot Nothing).Select(Function(t) t.LogOnInfo.ConnectionInfo).FirstOrDefault(Function(c) c.ServerName <> "")
            If ci Is Nothing Then Throw New InvalidOperationException("Report '" & Title & "' has no database log-on info.")
            Dim b As New SqlConnectionStringBuilder With {.DataSource = ci.ServerName, .InitialCatalog = ci.DatabaseName}
            If ci.UserID <> "" Then
                b.UserID = ci.UserID
                b.Password = ci.Password
            Else
                b.IntegratedSecurity = True
            End If
            Return b.ConnectionString
        End Function

        ''' <summary>The report's rows: its data source or query, kept where its selection formulas hold.</summary>
        Friend Function Rows() As DataTable
            Dim t As New DataTable
            If _source IsNot Nothing Then
                t = _source.ToTable()
            ElseIf Query <> "" Then
                Using cn As New SqlConnection(ConnectionString()), da As New SqlDataAdapter(Query, cn)
                    da.Fill(t)
                End Using
            End If
            Dim filters = {DataDefinition.RecordSelectionFormula, DataDefinition.GroupSelectionFormula}.Where(Function(f) f IsNot Nothing AndAlso f.Trim() <> "")
            If Not filters.Any() Then Return t
            Dim filter As String = String.Join(" AND ", filters.Select(Function(f) "(" & SelectionFormula.ToFilter(f, DataDefinition.FormulaFields) & ")"))
            Return New DataView(t, filter, "", DataViewRowState.CurrentRows).ToTable()
        End Function
    End Class

    Public Class DataDefinition
        Public ReadOnly Property FormulaFields As New FormulaFieldDefinitions
        Public Property RecordSelectionFormula As String = ""
        Public Property GroupSelectionFormula As String = ""
    End Class

    Public Class FormulaFieldDefinition
        Public Property Name As String
        Public Property Text As String = ""
    End Class

    Public Class FormulaFieldDefinitions
        Inherits Collection(Of FormulaFieldDefinition)

        ''' <summary>The formula field of that name; one the report lacks is added, so the value the code sets is kept.</summary>
        Default Public Overloads ReadOnly Property Item(ByVal name As String) As FormulaFieldDefinition
            Get
                Dim f As FormulaFieldDefinition = Me.FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
                If f Is Nothing Then
                    f = New FormulaFieldDefinition With {.Name = name}
                    Add(f)
                End If
                Return f
            End Get
        End Property
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New Tables
    End Class

    Public Class Tables
        Inherits Collection(Of Table)
    End Class

    Public Class Table
        Public Property Name As String
        Friend LogOnInfo As TableLogOnInfo

        Public Sub ApplyLogOnInfo(ByVal logonInfo As TableLogOnInfo)
            Me.LogOnInfo = logonInfo
        End Sub
    End Class

    Public Class PrintOptions
        Private _margins As New PageMargins With {.leftMargin = 360, .topMargin = 360, .rightMargin = 360, .bottomMargin = 360}
        Public Property PaperSize As PaperSize = PaperSize.PaperLetter
        Public Property PaperOrientation As PaperOrientation = PaperOrientation.Portrait

        Public ReadOnly Property PageMargins As PageMargins
            Get
                Return New PageMargins With {.leftMargin = _margins.leftMargin, .topMargin = _margins.topMargin, .rightMargin = _margins.rightMargin, .bottomMargin = _margins.bottomMargin}
            End Get
        End Property

        Public Sub ApplyPageMargins(ByVal margins As PageMargins)
            _margins = margins
        End Sub
    End Class

    Public Class ReportDefinition
        Public ReadOnly Property Sections As New Collection(Of Section) From {New Section}
    End Class

    Public Class Section
        Public ReadOnly Property ReportObjects As New Collection(Of ReportObject)
    End Class

    Public MustInherit Class ReportObject
        Public MustOverride ReadOnly Property Kind As ReportObjectKind
    End Class

    Public Class SubreportObject
        Inherits ReportObject
        Private ReadOnly _file As String
        Private _report As ReportDocument

        Friend Sub New(ByVal name As String, ByVal file As String)
            SubreportName = name
            _file = file
        End Sub

        Public ReadOnly Property SubreportName As String

        Public Overrides ReadOnly Property Kind As ReportObjectKind
            Get
                Return ReportObjectKind.SubreportObject
            End Get
        End Property

        ''' <summary>The subreport's document, loaded once, so log-on info applied to it stays.</summary>
        Public Function OpenSubreport(ByVal subreportName As String) As ReportDocument
            If _report Is Nothing Then
                _report = New ReportDocument
                _report.Load(_file)
            End If
            Return _report
        End Function
    End Class

    ''' <summary>Crystal selection formulas in their plain forms, rewritten as a DataView row filter.</summary>
    Friend Module SelectionFormula
        Friend Function ToFilter(ByVal formula As String, ByVal fields As FormulaFieldDefinitions) As String
            Dim sb As New StringBuilder
            For Each m As Match In Regex.Matches(formula, "(""(?:[^""]|"""")*""|'(?:[^']|'')*')|([^""']+)")
                Dim t As String = m.Value
                If m.Groups(1).Success Then
                    If t.StartsWith("""") Then t = "'" & t.Substring(1, t.Length - 2).Replace("""""", """").Replace("'", "''") & "'"
                Else
                    t = t.Replace("[", "(").Replace("]", ")")
                    t = Regex.Replace(t, "\bIsNull\s*\(\s*(\{[^}]+\})\s*\)", "($1 IS NULL)", RegexOptions.IgnoreCase)
                    t = Regex.Replace(t, "\bDate\s*\(\s*(\d+)\s*,\s*(\d+)\s*,\s*(\d+)\s*\)", "#$2/$3/$1#", RegexOptions.IgnoreCase)
                    t = Regex.Replace(t, "\{@([^}]+)\}", Function(f) "(" & ToFilter(fields(f.Groups(1).Value).Text, fields) & ")")
                    t = Regex.Replace(t, "\{(?:[^}.]*\.)?([^}]+)\}", "[$1]")
                End If
                sb.Append(t)
            Next
            Return sb.ToString()
        End Function
    End Module

End Namespace
