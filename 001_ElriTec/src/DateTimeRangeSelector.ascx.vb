''' <summary>
''' A web user control that holds a from/to date pair in two text boxes plus a range drop-down.
''' Setting FromDate or ToDate stores the date in a backing field and calls Page_Load directly,
''' which writes any stored dates into the text boxes; the Load event does the same. The getters
''' read the text boxes rather than the fields, so text the user typed takes precedence.
''' lf_SetTextBoxDate and lf_Clear change only the text boxes and leave the fields as they are.
''' </summary>
Public Class DateTimeRangeSelector
    Inherits System.Web.UI.UserControl

    Enum DateType
        FromDate
        ToDate
        Both
    End Enum


    Private _fromeDate, _toDate As Date?
    Private _ddRange As String
    Public Property ddRange() As String
        Get
            ' Reads the live selection on every call; the field only caches it.
            _ddRange = ddlrange.SelectedItem.Value
            Return _ddRange
        End Get
        Set(ByVal value As String)
            Try
                ' Clears the old selection first so at most one item is selected; a value not in
                ' the list makes FindByValue return Nothing, the error is swallowed, and nothing
                ' stays selected.
                Me.ddlrange.SelectedIndex = -1
                Me.ddlrange.Items.FindByValue(value).Selected = True
            Catch ex As Exception
            End Try

            _ddRange = value
        End Set
    End Property

    Public Property FromDate() As Date?
        Get
            Try
                ' Empty text returns Nothing without touching the field; text that fails to parse
                ' clears the field and also returns Nothing.
                If Not String.IsNullOrEmpty(txtfromdate.Text) Then
                    _fromeDate = Date.Parse(AOCulture.gf_ConvertToSystemDate(txtfromdate.Text))
                    Return _fromeDate
                End If
            Catch ex As Exception
                _fromeDate = Nothing
            End Try
        End Get
        Set(ByVal value As Date?)
            If Not _fromeDate.HasValue Then _fromeDate = Date.MinValue
            If Not Date.TryParse(value, _fromeDate) Then
                _fromeDate = Nothing
            Else
                _fromeDate = value
            End If
            ' Writes the new date into the text box at once, because the getter reads the text
            ' box.
            Page_Load(Nothing, Nothing)
        End Set
    End Property
    Public Property ToDate() As Date?
        Get
            Try
                If Not String.IsNullOrEmpty(txttodate.Text) Then
                    _toDate = Date.Parse(AOCulture.gf_ConvertToSystemDate(txttodate.Text))
                    Return _toDate
                End If
            Catch ex As Exception
                _toDate = Nothing
            End Try
        End Get
        Set(ByVal value As Date?)
            If Not _toDate.HasValue Then _toDate = Date.MinValue
            If Not Date.TryParse(value, _toDate) Then
                _toDate = Nothing
            Else
                _toDate = value
            End If
            Page_Load(Nothing, Nothing)
        End Set
    End Property
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A field holding Nothing leaves the existing text untouched.
        If _fromeDate.HasValue Then txtfromdate.Text = _fromeDate.Value.ToShortDateString()
        If _toDate.HasValue Then txttodate.Text = _toDate.Value.ToShortDateString()
        AOCulture.gf_AddDateFormatInfo(Me)
    End Sub

    ''' <summary>
    ''' DateType.Both matches neither branch, so nothing is set, and the text is written without
    ''' parsing.
    ''' </summary>
    Public Sub lf_SetTextBoxDate(ByVal datetype As DateType, ByVal value As String)
        If (datetype = DateType.ToDate) Then
            txttodate.Text = value
        ElseIf (datetype = DateType.FromDate) Then
            txtfromdate.Text = value
        End If
    End Sub
    ''' <summary>
    ''' The backing fields keep their dates, so the next Page_Load writes them back.
    ''' </summary>
    Public Sub lf_Clear(ByVal datetype As DateType)
        If (datetype = DateType.ToDate) Then
            txttodate.Text = ""
        ElseIf (datetype = DateType.FromDate) Then
            txtfromdate.Text = ""
        ElseIf (datetype = DateType.Both) Then
            txtfromdate.Text = ""
            txttodate.Text = ""

        End If
    End Sub
End Class
