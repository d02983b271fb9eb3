' Keeps one user's locale preferences and a matching CultureInfo in the ASP.NET session, and uses
' them to turn stored values into display text and display text back into Decimal and DateTime
' values. gf_Reset reads the first row of the preference locale table into a fresh AOCulture,
' builds the CultureInfo from its currency locale, and stores both under keys made from the
' session ID. Most shared methods call gf_GetAoCulture first, so both session entries exist before
' _aoCultureInfo is read. ApplyFormat and RemoveFormat pick a conversion by Format value, and
' gf_ApplyFormat and gf_RemoveFormat run them over controls matched by runtime type name. Other
' helpers put separators, currency symbol and date format into hidden fields of a hidden panel for
' client script, and the last region saves and restores each user's last tab and item per module
' in the user_Registry table.
Imports System.Globalization
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class AOCulture

#Region "Fields"

    ''' <summary>
    ''' Raw date format text from the preferences; the DateFormat getter maps it onto one of two
    ''' patterns.
    ''' </summary>
    Private _dateformat As String
    Private _TimeFormat As String
    Private _phoneFormat As String
    Private _PhoneNumberExtensionSpliter As String
    ''' <summary>
    ''' Set to True by gf_Reset when the preference flag reads "1"; PhoneFormat then reads as empty
    ''' while _phoneFormat keeps its value.
    ''' </summary>
    Private _NoPhoneFormat As Boolean
    ''' <summary>
    ''' Currency locale name; gf_Reset turns underscores into hyphens before building the
    ''' CultureInfo from it.
    ''' </summary>
    Private _Cultrue As String
    Private Shared _MyCulture As AOCulture

#End Region

#Region "Properties"

    Public Property DateFormat() As String
        Get
            'Supported formats
            'dd/MM/yyyy
            'MM/dd/yyyy
            If (_dateformat.ToUpper = "DD/MM/YYYY") Then
                Return "dd/MM/yyyy"
            End If
            Return "MM/dd/yyyy"
        End Get
        Set(ByVal value As String)
            _dateformat = value
        End Set
    End Property

    Public Property TimeFormat() As String
        Get
            Return _TimeFormat
        End Get
        Set(ByVal value As String)
            _TimeFormat = value
        End Set
    End Property

    Public Property PhoneFormat() As String
        Get
            ' Returns an empty string while NoPhoneFormat is set, without clearing the stored
            ' pattern, so turning the flag off brings the pattern back.
            If (NoPhoneFormat = True) Then
                Return String.Empty
            Else
                Return _phoneFormat
            End If
        End Get
        Set(ByVal value As String)
            If (_phoneFormat <> value) Then
                _phoneFormat = value
            End If
        End Set
    End Property

    Public Property PhoneNumberExtensionSpliter() As String
        Get
            Return _PhoneNumberExtensionSpliter
        End Get
        Set(ByVal value As String)
            _PhoneNumberExtensionSpliter = value
        End Set
    End Property

    Public Property NoPhoneFormat() As Boolean
        Get
            Return _NoPhoneFormat
        End Get
        Set(ByVal value As Boolean)
            _NoPhoneFormat = value
        End Set
    End Property

    Public Property Cultrue() As String
        Get
            Return _Cultrue
        End Get
        Set(ByVal value As String)
            _Cultrue = value
        End Set
    End Property

    ''' <summary>
    ''' Instance property, but it reads the shared session entry, so every AOCulture instance in a
    ''' session returns the same CultureInfo; reading it when the entry is missing triggers
    ''' gf_Reset.
    ''' </summary>
    Public ReadOnly Property AOCultInfo() As CultureInfo
        Get
            Return _aoCultureInfo
        End Get
    End Property

    ''' <summary>
    ''' Aliases share the numeric values of the five base members, so Select Case on a Format sees
    ''' an alias as its base member: Format.Time equals AODate and is formatted as a date, and
    ''' Format.Controls equals AOCurrency and is formatted as money.
    ''' </summary>
    Enum Format
        AODate = 0
        AODateTime = 1
        AODateLong = 2
        AOCurrency = 3
        ''' <summary>Numbers: ApplyFormat and RemoveFormat leave them as they are.</summary>
        AONumber = 4
        ' Names the pages use for the same formats.
        [Date] = AODate : ShortDate = AODate : DateShort = AODate : DateFormat = AODate : DatFmt = AODate : FormatDate = AODate
        SortableDate = AODate : DateSystem = AODate : GridDate = AODate : date_numeric = AODate : Time = AODate
        [DateTime] = AODateTime
        Currency = AOCurrency : CurrencyFormat = AOCurrency : CurrencyDecimals = AOCurrency : Currency_NoDecimals = AOCurrency
        money = AOCurrency : DateCurrency = AOCurrency : Number2Digits = AOCurrency : Controls = AOCurrency
        Number = AONumber : [Decimal] = AONumber : Numeric_NoDecimals = AONumber
    End Enum

    Enum CurrPosition
        Prefix
        Postfix
    End Enum

    Public ReadOnly Property AOCultSymbPos() As CurrPosition

        Get
            ' Formats 1234 as currency in the session culture and looks at the first character:
            ' en-US gives "$1,234.00", where '$' is no digit, so Prefix; fr-FR gives text starting
            ' with '1', so Postfix.
            Dim tmpString As String = 1234.ToString("c", _aoCultureInfo)
            If IsNumeric(tmpString.ToCharArray()(0)) Then
                Return CurrPosition.Postfix
            Else
                Return CurrPosition.Prefix
            End If

        End Get
    End Property

    ''' <summary>
    ''' Session key for the AOCulture object; it needs a current HttpContext with session state, and
    ''' differs from _AoCultureID only by the leading underscore.
    ''' </summary>
    Public Shared ReadOnly Property CultureID As String
        Get
            Return "AOCultrue" & System.Web.HttpContext.Current.Session.SessionID
        End Get
    End Property

    ''' <summary>
    ''' Session key for the CultureInfo built by gf_Reset.
    ''' </summary>
    Public Shared ReadOnly Property _AoCultureID As String
        Get
            Return "_AOCultrue" & System.Web.HttpContext.Current.Session.SessionID
        End Get
    End Property

    Public Shared ReadOnly Property MyCulture() As AOCulture
        Get
            ' Creates an empty AOCulture on first read without loading preferences; gf_Reset is
            ' what fills it from the preference table.
            If System.Web.HttpContext.Current.Session(CultureID) Is Nothing Then
                System.Web.HttpContext.Current.Session(CultureID) = New AOCulture
            End If
            Return (CType(System.Web.HttpContext.Current.Session(CultureID), AOCulture))
        End Get

    End Property

    Private Shared Property _aoCultureInfo() As CultureInfo
        Get
            ' A missing CultureInfo reloads everything through gf_Reset, which also replaces the
            ' session's AOCulture, so a reference taken from MyCulture before this read keeps the
            ' old object.
            If System.Web.HttpContext.Current.Session(_AoCultureID) Is Nothing Then
                gf_Reset()
            End If
            Return (CType(System.Web.HttpContext.Current.Session(_AoCultureID), Global.System.Globalization.CultureInfo))
        End Get
        Set(ByVal value As CultureInfo)
            System.Web.HttpContext.Current.Session(_AoCultureID) = value
        End Set
    End Property

#End Region

#Region "Methods"


    ''' <summary>
    ''' Private constructor: instances come only from MyCulture and gf_Reset, which put them in the
    ''' session.
    ''' </summary>
    Private Sub New()
        'Private Instantiation
    End Sub

    ''' <summary>
    ''' Entry point the formatting methods call first: loads preferences when the session has no
    ''' AOCulture yet and returns the session's AOCulture.
    ''' </summary>
    Public Shared Function gf_GetAoCulture() As AOCulture
        ' Only the AOCulture key is checked here; if the CultureInfo entry alone is missing, the
        ' _aoCultureInfo getter reloads it on its next read.
        If (System.Web.HttpContext.Current.Session(CultureID) Is Nothing) Then
            gf_Reset()
            System.Web.HttpContext.Current.Session(CultureID) = MyCulture
        End If
        Return CType(System.Web.HttpContext.Current.Session(CultureID), AOCulture)
    End Function


    ''' <summary>
    ''' load culture settings from cintrolpanel
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub gf_Reset()
        ' A new instance is stored first so values from an earlier load do not survive:
        ' NoPhoneFormat is only ever set to True below, and a fresh object starts with False and
        ' with every string field Nothing.
        System.Web.HttpContext.Current.Session(CultureID) = New AOCulture

        ' Just the first row of the table is read; with no table or no rows the fields stay
        ' Nothing and the culture name ends up empty.
        Dim _dt As DataTable = pref_User_functions.gf_GetPreferenceLocaleDataTable
        If (Not _dt Is Nothing AndAlso _dt.Rows.Count > 0) Then
            MyCulture.PhoneFormat = _dt.Rows(0).Item("phone_number_format").ToString
            MyCulture.Cultrue = _dt.Rows(0).Item("currency_locale").ToString
            MyCulture.DateFormat = _dt.Rows(0).Item("date_format").ToString
            MyCulture.TimeFormat = _dt.Rows(0).Item("time_format").ToString
            MyCulture.PhoneNumberExtensionSpliter = _dt.Rows(0).Item("phone_number_split_extension").ToString
            ' The flag column is compared as text, so only "1" turns phone formatting off.
            If (_dt.Rows(0).Item("flag_use_no_phone_format").ToString = "1") Then
                MyCulture.NoPhoneFormat = True
            End If

        End If
        ' A Nothing locale becomes an empty string, which CultureInfo treats as the invariant
        ' culture; underscores become hyphens, so "en_US" turns into "en-US". A name .NET does not
        ' know makes the constructor throw CultureNotFoundException out of gf_Reset.
        MyCulture.Cultrue = If(MyCulture.Cultrue, String.Empty).Replace("_", "-")
        ' Replaces the session CultureInfo that every formatting method reads.
        _aoCultureInfo = New CultureInfo(MyCulture.Cultrue)
    End Sub


#Region "Currency-Decimal Methods"

    ''' <summary>
    ''' apply currency format 
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="pDecPlaces"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_ApplyCurrencyFormat(ByVal value As Object, Optional ByVal pDecPlaces As Integer = 2) As String

        ' Makes sure the session culture is loaded before _aoCultureInfo is used below.
        gf_GetAoCulture()

        Try
            ' Nothing and text that IsNumeric rejects under the thread culture both give "0",
            ' without a currency symbol.
            If value Is Nothing OrElse Not IsNumeric(value.ToString) Then
                Return "0"
            End If

            ' The Decimal lands back in the Object variable; TryParse then turns it into text and
            ' parses it again under the thread culture. A value outside Decimal range throws here
            ' and the Catch returns "0".
            value = CType(value, Decimal)

            Dim _result As Decimal
            If Decimal.TryParse(value, _result) Then
                ' Standard "c" format with the requested decimals in the session culture: 1234.5
                ' with pDecPlaces 2 gives "$1,234.50" for en-US and "1.234,50 €" for de-DE.
                Return _result.ToString("c" & pDecPlaces, _aoCultureInfo)
            Else
                Return CType(value, String)
            End If

        Catch ex As Exception
            Return "0"
        End Try

    End Function

    ''' <summary>
    ''' convert from Decimal to sring
    ''' inclueো decimal symbol
    ''' 
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="pDecPlaces"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_ApplyPercentageFormat(ByVal value As Object, Optional ByVal pDecPlaces As Integer = 2) As String
        ' Same guard and conversion as gf_ApplyCurrencyFormat; only the format string differs.
        gf_GetAoCulture()
        Try
            If value Is Nothing OrElse Not IsNumeric(value.ToString) Then
                Return "0"
            End If
            value = CType(value, Decimal)
            Dim _result As Decimal
            If Decimal.TryParse(value, _result) Then
                ' The "P" format multiplies by 100, so callers pass a fraction: 0.125 with two
                ' places shows 12.50 with the culture's percent sign and placement.
                Return _result.ToString("P" & pDecPlaces, _aoCultureInfo)
            Else
                Return CType(value, String)
            End If
        Catch ex As Exception
            Return "0"
        End Try
    End Function

    ''' <summary>
    ''' Fixed-point text without group separators in the session culture: 1234.5 with two places
    ''' gives "1234.50" for en-US and "1234,50" for de-DE. A call with just a String argument binds
    ''' to the one-argument overload further down instead.
    ''' </summary>
    Public Shared Function gf_ApplyDecimalFormat(ByVal value As Object, Optional ByVal pDecPlaces As Integer = 2) As String

        gf_GetAoCulture()
        Try
            If value Is Nothing OrElse Not IsNumeric(value.ToString) Then
                Return "0"
            End If

            value = CType(value, Decimal)

            Dim _result As Decimal
            If Decimal.TryParse(value, _result) Then
                Return _result.ToString("f" & pDecPlaces, _aoCultureInfo)
            Else
                Return CType(value, String)
            End If

        Catch ex As Exception
            Return "0"
        End Try
    End Function

    ''' <summary>
    ''' No gf_GetAoCulture call here, but reading _aoCultureInfo runs gf_Reset when the session
    ''' entry is missing.
    ''' </summary>
    Public Shared Function gf_getCurrencySymbol() As String
        Return _aoCultureInfo.NumberFormat.CurrencySymbol
    End Function

    ''' <summary>
    ''' Returns the currency decimal separator, which can differ from the number decimal separator
    ''' used by gf_ConvertAODecToSysDecValue.
    ''' </summary>
    Public Shared Function gf_getDecimalSeparator() As String
        Return _aoCultureInfo.NumberFormat.CurrencyDecimalSeparator
    End Function

    Public Shared Function gf_ApplyDecimalFormat(ByVal value As String) As String

        gf_GetAoCulture()

        Dim _result As Decimal
        ' The input is parsed with the thread culture; text it cannot parse comes back unchanged.
        If Decimal.TryParse(value, _result) Then
            If (Not AOCulture.MyCulture.Cultrue = "") Then
                ' A locale name with a hyphen gets the general format of the session culture, with
                ' no group separators: "1234.5" parsed under en-US comes out as "1234,5" for
                ' de-DE. A name without a hyphen, or an empty one, returns the input as it was.
                If (AOCulture.MyCulture.Cultrue.Contains("-")) Then
                    Return _result.ToString(_aoCultureInfo)
                Else
                    Return value
                End If
            End If
        End If
        Return value

    End Function

    ''' <summary>
    ''' convert from currency formated number to decimal values
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(ByVal value As String) As Decimal
        ' Empty or Nothing text gives 0, and so does every parse failure, so callers cannot tell a
        ' blank field, a bad entry and a real zero apart.
        If String.IsNullOrEmpty(value) Then
            Return 0
        End If
        Try
            ' Only the session culture's currency symbol is removed; surrounding spaces are
            ' trimmed next.
            value = value.Replace(_aoCultureInfo.NumberFormat.CurrencySymbol, "")
            value = value.Trim

            'just removing group separator in case of '.'
            'System group supported separator are , .  and space
            'thousand group separator can not be more than one character, so first need to remove it
            If _aoCultureInfo.NumberFormat.CurrencyGroupSeparator() = "." Then
                ' Dots are dropped before any comma becomes the thread culture's decimal point, so
                ' the new point is not removed with them. For a de-DE session on an en-US thread,
                ' "1.234,56 €" becomes "1.234,56", then "1234,56", then "1234.56", which parses as
                ' 1234.56.
                value = value.Replace(".", "")
            End If
            If _aoCultureInfo.NumberFormat.CurrencyDecimalSeparator = "," Then
                value = value.Replace(_aoCultureInfo.NumberFormat.CurrencyDecimalSeparator, CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator)
            End If
            ' With a non-dot group separator such as the en-US ",", each one is swapped for the
            ' thread culture's group separator, and the decimal separator for the thread's; for an
            ' en-US session on an en-US thread, "$1,234.56" is left as "1,234.56".
            If _aoCultureInfo.NumberFormat.CurrencyGroupSeparator <> "." Then
                value = value.Replace(_aoCultureInfo.NumberFormat.CurrencyGroupSeparator, CultureInfo.CurrentCulture.NumberFormat.CurrencyGroupSeparator)
            End If

            If _aoCultureInfo.NumberFormat.CurrencyDecimalSeparator <> "," Then
                value = value.Replace(_aoCultureInfo.NumberFormat.CurrencyDecimalSeparator, CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator)
            End If
            value = value.Trim

            ' NumberStyles.Currency with the thread culture accepts group separators, a sign or
            ' parentheses, and the thread culture's currency symbol.
            Dim _result As Decimal = Decimal.Parse(value, NumberStyles.Currency)


            Return _result

        Catch ex As FormatException
            Return 0
        Catch ex As Exception
            Return 0
        End Try


    End Function

    ''' <summary>
    ''' Tries the session culture first, then a separator swap into the thread culture; Nothing,
    ''' empty text and any failure give 0.
    ''' </summary>
    Public Shared Function gf_ConvertAODecToSysDecValue(ByVal value As String) As Decimal
        If String.IsNullOrEmpty(value) Then
            Return 0D
        End If
        Dim t As NumberStyles

        Try
            value = value.Replace(_aoCultureInfo.NumberFormat.CurrencySymbol, "")

            ' These styles allow a decimal point and group separators but no sign and no
            ' surrounding spaces, so "1.234,5" parses as 1234.5 for a de-DE session, while a
            ' negative number or text with a trailing space goes on to the fallback below.
            t = (NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands)
            Dim _result As Decimal
            ' On success the text is parsed a second time with the same arguments for the returned
            ' value.
            If Decimal.TryParse(value, t, _aoCultureInfo, _result) Then
                Return Decimal.Parse(value, t, _aoCultureInfo)
            End If

            ' The fallback uses the number separators, not the currency ones, and parses with
            ' NumberStyles.Currency in the thread culture.
            value = value.Replace(_aoCultureInfo.NumberFormat.NumberGroupSeparator, CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator)
            value = value.Replace(_aoCultureInfo.NumberFormat.NumberDecimalSeparator, CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)

            Return Decimal.Parse(value.Trim, NumberStyles.Currency)

        Catch ex As FormatException
            Return 0
        Catch ex As Exception
            Return 0
        End Try

    End Function


#End Region

#Region "Date Methods"

    ''' <summary>
    ''' Turns date text read under the thread culture into slash-separated text in the user's date
    ''' pattern.
    ''' </summary>
    Public Shared Function gf_ApplyDateFormat(ByVal value As String) As String

        gf_GetAoCulture()

        Try
            ' Empty or Nothing input is handed back as is.
            If String.IsNullOrEmpty(value) Then
                Return value
            End If
            Dim _d As DateTime
            ' Text that does not parse as a date is replaced by today's date, so the result is
            ' still a date string.
            If Not DateTime.TryParse(value, _d) Then
                _d = Today
            End If
            ' The getter yields one of the two patterns, and each branch here writes the matching
            ' slash form.
            If (Not String.IsNullOrEmpty(AOCulture.MyCulture.DateFormat)) Then
                If AOCulture.MyCulture.DateFormat.ToUpper = "MM/DD/YYYY" Then
                    ' In a custom format the "/" stands for the thread culture's date separator,
                    ' so on a thread whose separator is "." the format yields dots; the Replace
                    ' puts slashes back.
                    Return String.Format("{0:MM/dd/yyyy}", _d).Replace(CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator, "/")
                ElseIf AOCulture.MyCulture.DateFormat.ToUpper = "DD/MM/YYYY" Then
                    Return String.Format("{0:dd/MM/yyyy}", _d).Replace(CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator, "/")
                End If
            End If
            Return String.Empty
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function


    ''' <summary>
    ''' AODateLong builds a long form with a three-letter day name; every other Format value gets
    ''' the full date and time of en-US or en-GB, matching the user's pattern.
    ''' </summary>
    Public Shared Function gf_ApplyDateTimeFormat(ByVal value As DateTime, ByVal pFormat As Format) As String
        gf_GetAoCulture()
        If pFormat = Format.AODateLong Then
            ' Day names longer than two characters are cut to their first three, such as "Mon"
            ' from "Monday" in en-US; right-to-left cultures get the year before the day number.
            If value.ToString("dddd", _aoCultureInfo).Length > 2 Then
                If _aoCultureInfo.TextInfo.IsRightToLeft Then
                    Return value.ToString("dddd", _aoCultureInfo).Substring(0, 3) & value.ToString(", MMMM yyyy,dd", _aoCultureInfo)
                Else
                    Return value.ToString("dddd", _aoCultureInfo).Substring(0, 3) & value.ToString(", MMMM dd,yyyy", _aoCultureInfo)
                End If
            Else
                ' Day names of one or two characters are kept whole.
                Return value.ToString("dddd, MMMM dd,yyyy", _aoCultureInfo)
            End If
        Else
            If (Not String.IsNullOrEmpty(AOCulture.MyCulture.DateFormat)) Then

                If AOCulture.MyCulture.DateFormat.ToUpper = "MM/DD/YYYY" Then
                    ' A CultureInfo alone gives that culture's general "G" pattern: a month-first
                    ' date with 12-hour time for en-US, and a day-first date with 24-hour time for
                    ' en-GB.
                    Return value.ToString(New System.Globalization.CultureInfo("en-US"))
                ElseIf AOCulture.MyCulture.DateFormat.ToUpper = "DD/MM/YYYY" Then
                    Return value.ToString(New System.Globalization.CultureInfo("en-GB"))
                End If
            End If
        End If
        ' Fallback in the thread culture's short date pattern, without time.
        Return value.ToShortDateString

    End Function

    ''' <summary>
    ''' Parses user-entered date text under the user's pattern. Any failure, including Nothing
    ''' input, returns today's date and sets pFailed; the flag is never reset to False, so a caller
    ''' must pass it in as False.
    ''' </summary>
    Public Shared Function gf_ConvertToSystemDate(ByVal value As String, Optional ByRef pFailed As Boolean = False) As DateTime
        gf_GetAoCulture()
        Try
            If value.Contains("/") Then

                Dim dateArray As String() = value.Split("/"c)
                ' Pads a one-digit first or second part with a zero, so "M/d/yyyy" text fits the
                ' two-digit exact patterns below; text with one slash still splits into two parts,
                ' and any third part is left alone.
                dateArray(0) = If(dateArray(0).Length < 2, "0" & dateArray(0), dateArray(0))
                dateArray(1) = If(dateArray(1).Length < 2, "0" & dateArray(1), dateArray(1))
                value = String.Join("/", dateArray)
            End If

            If (Not String.IsNullOrEmpty(AOCulture.MyCulture.DateFormat)) Then
                If AOCulture.MyCulture.DateFormat.ToUpper = "MM/DD/YYYY" Then
                    Dim d As DateTime

                    ' Exact patterns reject text with a time part; such text falls through to the
                    ' looser TryParse in the thread culture.
                    If DateTime.TryParseExact(value, "MM/dd/yyyy", CultureInfo.GetCultureInfo("en-US"), DateTimeStyles.None, d) Then
                        Return d
                    End If

                    ' The same pattern is tried in en-GB, then a loose parse with the thread
                    ' culture's own order.
                    If DateTime.TryParseExact(value, "MM/dd/yyyy", CultureInfo.GetCultureInfo("en-GB"), DateTimeStyles.None, d) Then
                        Return d
                    End If

                    If DateTime.TryParse(value, d) Then
                        Return d
                    End If

                Else
                    If AOCulture.MyCulture.DateFormat.ToUpper = "DD/MM/YYYY" Then

                        Dim d As DateTime

                        ' Here the exact patterns use the thread culture, whose date separator
                        ' replaces "/" in the pattern; day-first is tried before month-first, so
                        ' text valid both ways is read as day-first.
                        If DateTime.TryParseExact(value, "dd/MM/yyyy", CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then
                            Return d
                        End If

                        If DateTime.TryParseExact(value, "MM/dd/yyyy", CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then
                            Return d
                        End If

                        If DateTime.TryParse(value, d) Then
                            Return d
                        End If

                    End If
                End If
            End If
            ' Reached when no earlier attempt succeeded; an en-US parse that fails throws
            ' FormatException into the Catch.
            Return DateTime.Parse(value, CultureInfo.GetCultureInfo("en-US"))
        Catch
            ' Any failure returns today's date; pFailed tells a caller that asks for it that the
            ' input was no date.
            pFailed = True
            Return Now().Date
        End Try
    End Function


    ''' <summary>
    ''' Fills the hidden panel with the session culture's currency symbol, separators and a sample
    ''' amount, then adds the date format field. Nothing is written when the session culture is
    ''' Nothing.
    ''' </summary>
    Public Shared Sub gf_AddDateFormatAndCurrencyInfo(ByRef sender As Page)
        gf_GetAoCulture()
        If _aoCultureInfo Is Nothing Then
            Exit Sub
        End If
        ' The four currency fields are created only together with the panel; when the panel
        ' already exists, the lookups below reuse the fields it holds and skip missing ones.
        If sender.FindControl("crInfocontainer") Is Nothing Then
            lf_addCurrencyFields(sender)
        End If

        Dim _cnt As Panel = CType(sender.Form.FindControl("crInfocontainer"), Panel)

        Dim _nfFormat = _aoCultureInfo.NumberFormat

        Dim _TmpCtrl As Control

        _TmpCtrl = _cnt.FindControl("CrSymbol")
        If (Not _TmpCtrl Is Nothing) Then
            CType(_TmpCtrl, HiddenField).Value = _nfFormat.CurrencySymbol
        End If

        ' Sample amount formatted with the session culture, such as "$12,345,600.57" for en-US, so
        ' client script can see symbol position, grouping and rounding in one string.
        Dim _c As Decimal = 12345600.568D

        _TmpCtrl = _cnt.FindControl("crTestValue")
        If (Not _TmpCtrl Is Nothing) Then
            CType(_TmpCtrl, HiddenField).Value = _c.ToString("c", _aoCultureInfo)
        End If


        _TmpCtrl = _cnt.FindControl("CrDecimalSeperator")
        If (Not _TmpCtrl Is Nothing) Then
            CType(_TmpCtrl, HiddenField).Value = _nfFormat.CurrencyDecimalSeparator
        End If

        _TmpCtrl = _cnt.FindControl("CrGroupSeperator")
        If (Not _TmpCtrl Is Nothing) Then
            CType(_TmpCtrl, HiddenField).Value = _nfFormat.CurrencyGroupSeparator
        End If

        ' Adds or refreshes the AODateFormat field in the same panel.
        lf_addAODateFields(sender)

    End Sub

    ''' <summary>
    ''' Counterpart of the method above for the thread culture: the sys* fields get its currency
    ''' symbol, currency and number separators, and a sample amount.
    ''' </summary>
    Public Shared Sub gf_AddSystemCurrencyInfo(ByRef sender As Page)

        If _aoCultureInfo Is Nothing Then
            Exit Sub
        End If
        If sender.FindControl("sysInfocontainer") Is Nothing Then
            lf_addSysCurrencyFields(sender)
        End If

        ' Falls back to the crInfocontainer panel, which is where lf_addSysCurrencyFields places
        ' its fields through lf_AddContainer.
        Dim _cnt As Panel = CType(If(sender.Form.FindControl("sysInfocontainer"), sender.Form.FindControl("crInfocontainer")), Panel)

        Dim _nfFormat = System.Globalization.CultureInfo.CurrentCulture.NumberFormat

        Dim _TmpCtrl As Control

        _TmpCtrl = _cnt.FindControl("sysSymbol")
        If (Not _TmpCtrl Is Nothing) Then
            CType(_TmpCtrl, HiddenField).Value = _nfFormat.CurrencySymbol
        End If

        Dim _c As Decimal = 12345600.568D

        _TmpCtrl = _cnt.FindControl("sysTestValue")
        If (Not _TmpCtrl Is Nothing) Then
            ' The sample here is 123456.256 formatted as currency in the thread culture.
            CType(_TmpCtrl, HiddenField).Value = (123456.256).ToString("c", System.Globalization.CultureInfo.CurrentCulture)
        End If

        _TmpCtrl = _cnt.FindControl("sysDecimalSeperator")
        If (Not _TmpCtrl Is Nothing) Then
            CType(_TmpCtrl, HiddenField).Value = _nfFormat.CurrencyDecimalSeparator
        End If

        _TmpCtrl = _cnt.FindControl("sysGroupSeperator")
        If (Not _TmpCtrl Is Nothing) Then
            CType(_TmpCtrl, HiddenField).Value = _nfFormat.CurrencyGroupSeparator
        End If

        _TmpCtrl = _cnt.FindControl("NumDecimalSeperator")
        If (Not _TmpCtrl Is Nothing) Then
            CType(_TmpCtrl, HiddenField).Value = _nfFormat.NumberDecimalSeparator
        End If

        _TmpCtrl = _cnt.FindControl("NumGroupSeperator")
        If (Not _TmpCtrl Is Nothing) Then
            CType(_TmpCtrl, HiddenField).Value = _nfFormat.NumberGroupSeparator
        End If

    End Sub

    ''' <summary>
    ''' Creates the four currency hidden fields in the shared panel; their IDs are the names
    ''' gf_AddDateFormatAndCurrencyInfo looks up.
    ''' </summary>
    Public Shared Sub lf_addCurrencyFields(ByRef sender As Page)
        Dim _cnt As Panel = lf_AddContainer(sender)

        Dim _Sym As New HiddenField
        _Sym.ID = "CrSymbol"
        _cnt.Controls.Add(_Sym)
        Dim _DecSep As New HiddenField
        _DecSep.ID = "CrDecimalSeperator"
        _cnt.Controls.Add(_DecSep)
        Dim _GrpSep As New HiddenField
        _GrpSep.ID = "CrGroupSeperator"
        _cnt.Controls.Add(_GrpSep)
        Dim _TestValue As New HiddenField
        _TestValue.ID = "crTestValue"
        _cnt.Controls.Add(_TestValue)
    End Sub

    ''' <summary>
    ''' Same as lf_addCurrencyFields, with the sys* IDs read by gf_AddSystemCurrencyInfo.
    ''' </summary>
    Public Shared Sub lf_addSysCurrencyFields(ByRef sender As Page)
        Dim _cnt As Panel = lf_AddContainer(sender)

        Dim _Sym As New HiddenField
        _Sym.ID = "sysSymbol"
        _cnt.Controls.Add(_Sym)
        Dim _DecSep As New HiddenField
        _DecSep.ID = "sysDecimalSeperator"
        _cnt.Controls.Add(_DecSep)
        Dim _GrpSep As New HiddenField
        _GrpSep.ID = "sysGroupSeperator"
        _cnt.Controls.Add(_GrpSep)
        Dim _TestValue As New HiddenField
        _TestValue.ID = "sysTestValue"
        _cnt.Controls.Add(_TestValue)
    End Sub

    Public Shared Sub lf_addAODateFields(ByRef sender As Page)
        Dim _cnt As Panel = lf_AddContainer(sender)

        ' Refreshes the field when it exists, so a postback shows the current preference; the
        ' value is "MM/DD/YYYY" or "DD/MM/YYYY", the upper-cased DateFormat.
        If Not _cnt.FindControl("AODateFormat") Is Nothing Then
            CType(_cnt.FindControl("AODateFormat"), HiddenField).Value = AOCulture.MyCulture.DateFormat.ToUpper
        Else
            Dim _Format As New HiddenField
            _Format.ID = "AODateFormat"
            _Format.Value = AOCulture.MyCulture.DateFormat.ToUpper
            _cnt.Controls.Add(_Format)
        End If

    End Sub

    Public Shared Function lf_AddContainer(ByRef sender As Page) As Panel
        ' Creates the panel once per page, hidden with display:none, as a child of the page form,
        ' so sender.Form must exist. Later calls return the existing panel.
        If sender.FindControl("crInfocontainer") Is Nothing Then
            Dim _cnt As New Panel
            _cnt.ID = "crInfocontainer"
            _cnt.Style.Add("display", "none")
            sender.Form.Controls.Add(_cnt)
            Return _cnt
        Else
            Return CType(sender.FindControl("crInfocontainer"), Panel)
        End If
    End Function

    ''' <summary>
    ''' this function added to add date format to page
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <remarks></remarks>
    Public Shared Sub gf_AddDateFormatInfo(ByRef sender As Page)
        ' Date-only variant: makes sure the panel exists and writes the AODateFormat field, with
        ' no currency fields.
        gf_GetAoCulture()
        If _aoCultureInfo Is Nothing Then
            Exit Sub
        End If
        If sender.FindControl("crInfocontainer") Is Nothing Then
            lf_AddContainer(sender)
        End If

        Dim _cnt As Panel = CType(sender.Form.FindControl("crInfocontainer"), Panel)

        Dim _nfFormat = _aoCultureInfo.NumberFormat

        lf_addAODateFields(sender)

    End Sub

    Public Shared Sub gf_AddDateFormatInfo(ByRef sender As DateTimeRangeSelector)
        gf_GetAoCulture()
        If _aoCultureInfo Is Nothing Then
            Exit Sub
        End If

        Dim _nfFormat = _aoCultureInfo.NumberFormat
        ' The field goes inside the range selector itself, so the selector carries its own copy of
        ' the date format.
        If sender.FindControl("AODateFormat") Is Nothing Then
            Dim _Format As New HiddenField
            _Format.ID = "AODateFormat"
            _Format.Value = AOCulture.MyCulture.DateFormat.ToUpper
            sender.Controls.Add(_Format)
        Else
            CType(sender.FindControl("AODateFormat"), HiddenField).Value = AOCulture.MyCulture.DateFormat.ToUpper

        End If

    End Sub

#End Region

#Region " Convert to UI "

    ' this mathud will calles the insert and update store procedure or the submit button 
    ' so we need to pass withe format we need to conver our date src 
    ' if AOformat = AODate we need to change all date avilabel in textboxes to userculture DateFormat 
    ' els if AOformat = AOcukuyte we need to change all NumericTextBoxes to user culture format

    ''' <summary>
    ''' convert date wih cuuretn user format to data format
    ''' </summary>
    ''' <param name="AOformat"></param>
    ''' <param name="_cntr"></param>
    ''' <remarks></remarks>
    Public Shared Sub gf_ApplyFormat(ByVal AOformat As Format, ByVal ParamArray _cntr() As Control)
        Dim _ctr_ As Control
        For Each _ctr_ In _cntr
            ' Controls are matched by the exact runtime type name; other control types are
            ' skipped.
            Select Case _ctr_.GetType.Name
                Case "TextBox"
                    If AOformat = Format.AODateLong Then
                        ' For AODateLong the raw text is first copied to a hidden field named
                        ' after the TextBox with "_HdenValue" appended, found through the page, so
                        ' the unformatted value is kept beside the long display form.
                        If (Not CType(_ctr_, TextBox).Page.FindControl(_ctr_.ID & "_HdenValue") Is Nothing) Then
                            CType(_ctr_.Page.FindControl(_ctr_.ID & "_HdenValue"), HiddenField).Value = CType(_ctr_, TextBox).Text
                        End If
                    End If
                    CType(_ctr_, TextBox).Text = ApplyFormat(CType(_ctr_, TextBox).Text, AOformat)
                Case "Label"
                    CType(_ctr_, Label).Text = ApplyFormat(CType(_ctr_, Label).Text, AOformat)
                Case "Hidden", "HiddenField"
                    CType(_ctr_, HiddenField).Value = ApplyFormat(CType(_ctr_, HiddenField).Value, AOformat)
                ' Runtime type name of the range selector user control; each non-Nothing end of
                ' the range is formatted and written back through lf_SetTextBoxDate.
                Case "datetimerangeselector_ascx"
                    Dim _dtr As DateTimeRangeSelector = CType(_ctr_, DateTimeRangeSelector)
                    If _dtr.ToDate IsNot Nothing Then
                        _dtr.lf_SetTextBoxDate(DateTimeRangeSelector.DateType.ToDate, CType(ApplyFormat(_dtr.ToDate, AOformat), String))
                    End If
                    If _dtr.FromDate IsNot Nothing Then
                        _dtr.lf_SetTextBoxDate(DateTimeRangeSelector.DateType.FromDate, CType(ApplyFormat(_dtr.FromDate, AOformat), String))
                    End If
            End Select

        Next
    End Sub


    ''' <summary>
    ''' convert string vlue form format to another
    ''' </summary>
    ''' <param name="_value"></param>
    ''' <param name="_aoformat"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ApplyFormat(ByVal _value As String, ByVal _aoformat As Format) As Object
        ' Formats one value for display by Format: AOCurrency, AODate, AODateTime and AODateLong
        ' are converted, while AONumber and empty text come back unchanged. Every path returns a
        ' String inside the Object.
        Dim _Decvalue As Decimal
        Dim _DateValue As DateTime
        If Not String.IsNullOrEmpty(_value) Then
            Select Case _aoformat
                Case Format.AOCurrency
                    ' Text in the thread culture parses directly; otherwise it is read as
                    ' session-culture currency text. For an en-US thread and a de-DE session,
                    ' "1.234,50 €" fails the first parse, converts to 1234.50 and is shown again
                    ' as "1.234,50 €".
                    If Not Decimal.TryParse(_value, _Decvalue) Then
                        _Decvalue = gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(_value)
                    End If

                    If _Decvalue <> 0 Then
                        _value = gf_ApplyCurrencyFormat(_Decvalue, 2)

                    Else
                        ' Zero and unreadable text both end here and show as the culture's zero
                        ' amount, such as "$0.00" for en-US.
                        Return gf_ApplyCurrencyFormat("0.00", 2) 'add 0 in data field if value is null.

                    End If

                Case Format.AODate
                    ' Only text the thread culture reads as a date is reformatted; anything else
                    ' is returned as entered.
                    If Date.TryParse(_value, _DateValue) Then
                        _value = gf_ApplyDateFormat(_value)
                    Else
                        Return _value
                    End If
                Case Format.AODateTime, Format.AODateLong
                    If DateTime.TryParse(_value, _DateValue) Then
                        ' The string is converted to DateTime implicitly for the call, again under
                        ' the thread culture.
                        _value = gf_ApplyDateTimeFormat(_value, _aoformat)
                    Else
                        Return _value
                    End If
                Case Else
            End Select
        End If
        Return _value
    End Function

#End Region

#Region " Convert From UI "

    ''' <summary>
    ''' convert from forat selected to system deafult format
    ''' </summary>
    ''' <param name="AOformat"></param>
    ''' <param name="_cntr"></param>
    ''' <remarks></remarks>
    Public Shared Sub gf_RemoveFormat(ByVal AOformat As Format, ByVal ParamArray _cntr() As Control)
        ' Controls are matched by exact runtime type name, so subclasses of TextBox or Label
        ' are skipped. RemoveFormat returns a Decimal or DateTime (or the text itself when it is
        ' no date), and assigning it to Text turns it back into text in the thread culture.
        For Each _ctr_ As Control In _cntr
            Select Case _ctr_.GetType.Name
                Case "TextBox"
                    CType(_ctr_, TextBox).Text = RemoveFormat(CType(_ctr_, TextBox).Text, AOformat)
                Case "Label"
                    CType(_ctr_, Label).Text = RemoveFormat(CType(_ctr_, Label).Text, AOformat)
                Case "Hidden"
                    CType(_ctr_, HiddenField).Value = RemoveFormat(CType(_ctr_, HiddenField).Value, AOformat)
                Case "HiddenField"
                    CType(_ctr_, HiddenField).Value = RemoveFormat(CType(_ctr_, HiddenField).Value, AOformat)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' convert from selected foramt to ananther 
    ''' </summary>
    ''' <param name="_value"></param>
    ''' <param name="_aoformat"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RemoveFormat(ByVal _value As String, ByVal _aoformat As Format) As Object
        ' AODateLong text, empty values and date text that is no date are returned unchanged.
        If Not String.IsNullOrEmpty(_value) Then
            Select Case _aoformat
                Case Format.AOCurrency

                    ' Currency text becomes a Decimal, or 0 when it cannot be read.
                    Return gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(_value)
                Case Format.AODate
                    Dim _failed As Boolean
                    ' _failed starts False in each call, as gf_ConvertToSystemDate requires.
                    Dim _date As DateTime = gf_ConvertToSystemDate(_value, _failed)
                    If Not _failed Then Return _date
                Case Format.AODateTime
                    Dim _failed As Boolean
                    Dim _date As DateTime = gf_ConvertToSystemDate(_value, _failed)
                    If Not _failed Then Return _date
                Case Else
            End Select
        End If
        Return _value
    End Function

#End Region

#Region "Save Page View"

    ''' <summary>
    ''' escape a value pasted into a SQL text literal
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function lf_SqlValue(ByVal value As Object) As String
        ' Doubles each single quote so the value can sit inside a quoted SQL literal; Nothing
        ' becomes an empty string.
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' $save the selceted master tab and slected item 
    ''' </summary>
    ''' <param name="sender">page</param>
    ''' <param name="sendermodule">mosule calling the function</param>
    ''' <param name="tabName">Tab name .. every module has it own tabs</param>
    ''' <param name="id"> id of the module .. ex. casev id , requrest id event id each module has its own ID</param>
    ''' <remarks></remarks>
    Public Shared Sub gf_SaveUserPageView(ByRef sender As Page, ByVal sendermodule As Security.SecModules, ByVal tabName As String, Optional ByVal id As String = "")
        Try
            ' Nothing is saved unless the user's maintain-state flag is on.
            If gf_flag_maintain_state(sender) = False Then
                Exit Sub
            End If
            ' Updates first, keyed by user and upper-cased module name; a result of 0 from the
            ' UPDATE leads to an INSERT of the same values. Exceptions are swallowed, so a failed
            ' save leaves the page running.
            Dim _res As Integer = mdlData.gf_ExecuteQuery(CType(sender.Session("cnGlobal"), SqlClient.SqlConnection), "UPDATE user_Registry SET selected_tab='" & lf_SqlValue(tabName) & _
                                                    "' ,selectedID='" & lf_SqlValue(id) & "'  where user_id='" & _
                                                    lf_SqlValue(sender.Session("gs_user_id")) & "' and module_name='" & sendermodule.ToString.ToUpper & "'")

            If _res = 0 Then
                Dim _result As Integer = mdlData.gf_ExecuteQuery(CType(sender.Session("cnGlobal"), SqlClient.SqlConnection), "INSERT INTO  user_Registry (user_id,module_name, selected_tab,selectedID) VALUES('" & _
                         lf_SqlValue(sender.Session("gs_user_id")) & "' ,'" & sendermodule.ToString.ToUpper & "','" & lf_SqlValue(tabName) & "','" & lf_SqlValue(id) & "')")
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' this procedure loade the page view for the selected module
    ''' </summary>
    ''' <param name="sender">page</param>
    ''' <param name="sendermodule">modue caling the function </param>
    ''' <remarks></remarks>
    Public Shared Sub gf_SetUserPageView(ByRef sender As Page, ByVal sendermodule As Security.SecModules)
        Dim _url As String
        Try

            ' The restore runs only with maintain-state on and when gf_PageHasState finds no sign
            ' that this request already has a target.
            If gf_flag_maintain_state(sender) = False Then
                Exit Sub
            End If
            If gf_PageHasState(sender, sendermodule) Then Exit Sub

            Dim dt As DataTable = TypeHelper.gf_GetDataTable("SELECT selected_tab,selectedid FROM user_Registry where user_id='" & _
                                 lf_SqlValue(sender.Session("gs_user_id")) & "' and module_name='" & sendermodule.ToString.ToUpper & "'")

            ' Set before the rows are read, so for the rest of the session gf_PageHasState returns
            ' True for this module, and the saved view is restored at most once until DetailPage
            ' names another module.
            System.Web.HttpContext.Current.Session("DetailPage") = sendermodule.ToString
            ' Each branch ends in a return, an exit or the transfer, so just the first row is
            ' used.
            For Each _lst As Object In dt.Rows
                Select Case sendermodule
                    Case sendermodule.TimeExpense
                        ' PVR=1 marks the target request, so gf_PageHasState stops the restore
                        ' there instead of repeating it.
                        _url = "../TimeExpense/TimeAndExpense.aspx?Page=Time&destinationpage=" & _lst("selected_tab") & "&id=" & _lst("selectedID") & "&PVR=1"
                        If _lst("selected_tab") = "TEList" Then
                            _url = "../TimeExpense/TEList.aspx?Page=Time&PVR=1"
                        End If
                    Case sendermodule.Contacts
                        If _lst("selected_tab") <> "List" Then
                            _url = "../Contact/ContactEdit.aspx?Page=Contact&ContactId=" & _lst("selectedID") & "&cancel=" & _lst("selected_tab") & "&ContactStatus=True&PVR=1"
                        Else
                            Return
                        End If

                    Case sendermodule.Calendar
                        _url = "../Cal/CalendarDetailView.aspx?Page=Calendar&SelectedTab=" & _lst("selected_tab") & "&pEventID=" & _lst("selectedID") & "&PVR=1"
                        If _lst("selected_tab") = "Calendar" Then
                            ' Exit Try leaves the loop and the method without a transfer, keeping
                            ' the page that was asked for.
                            Exit Try
                        ElseIf sender.Request.QueryString("SelectedTab") IsNot Nothing AndAlso sender.Request.QueryString("SelectedTab") = _lst("selected_tab") Then
                            Exit Try
                        End If
                        If _lst("selected_tab") = "MyList" Then
                            _url = "../Cal/EventList.aspx?Page=Calendar&PVR=1"
                        End If

                    Case sendermodule.Projects
                        _url = "../Project/ProjectDetailView.aspx?Page=Project&_setTab=" & _lst("selected_tab") & "&pid=" & _lst("selectedID") & "&PVR=1"
                        If _lst("selected_tab") = "MyList" Then
                            Exit Try
                        ElseIf sender.Request.QueryString("SelectedTab") IsNot Nothing AndAlso sender.Request.QueryString("SelectedTab") = _lst("selected_tab") Then
                            Exit Try
                        End If
                        If _lst("selected_tab") = "MyList" Then
                            _url = "../Cal/EventList.aspx?Page=Calendar&PVR=1"
                        End If

                    Case sendermodule.Preferances

                        ' For preferences the saved tab is handed to client script as sNodeText,
                        ' JavaScript-encoded inside the quoted literal.
                        _url = _lst("selected_tab")
                        If Not String.IsNullOrEmpty(_url) Then
                            _url = "<script type=""text/javascript"">  sNodeText='" & System.Web.HttpUtility.JavaScriptStringEncode(_url) & "';  </script>"
                            sender.ClientScript.RegisterStartupScript(sender.GetType, "RestoreView", _url, False)
                        End If


                        Exit Sub
                    Case sendermodule.Reports

                        Dim _reportspanelTree As TreeView = CType(sender.FindControl("tvStandardReports"), TreeView)

                        ' FindNode takes a value path, so the saved tab must hold the node's path;
                        ' the node is selected and its ancestors are expanded so it shows.
                        Dim _CurrentNode As TreeNode = _reportspanelTree.FindNode(_lst("selected_tab"))
                        If _CurrentNode Is Nothing Then Return
                        _CurrentNode.Selected = True
                        expandeNodeParent(_CurrentNode)
                        Exit Sub
                    Case sendermodule.BillingPayments
                        If _lst("selected_tab") = "projectsTab" Then
                            Return
                        End If
                        _url = "../Billing/Billing.aspx?Page=Billing&SelTab=" & _lst("selected_tab") & "&pid=" & _lst("selectedID") & "&PVR=1"


                    Case sendermodule.Documents, sendermodule.Notes, sendermodule.ProjectChecklists, _
                         sendermodule.RFIs, sendermodule.Submittals, sendermodule.Drawings, sendermodule.Charts
                        Return
                    Case Else
                        Return
                End Select

                ' Server.Transfer runs the target page in the same request.
                sender.Server.Transfer(_url)
                Return
            Next
        Catch

        End Try
    End Sub


    ''' <summary>
    ''' Recurses to the root first, then expands on the way back, so every ancestor and the node
    ''' itself end up expanded.
    ''' </summary>
    Private Shared Sub expandeNodeParent(ByRef node As TreeNode)
        If node.Parent IsNot Nothing Then
            expandeNodeParent(node.Parent)
        End If
        node.Expand()
    End Sub
    ''' <summary>
    ''' check if page repaid after save 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="sendermodule"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_PageHasState(ByRef sender As Page, ByVal sendermodule As Security.SecModules) As Boolean
        Try
            ' True means the request already names what to show, so no saved view is restored:
            ' PVR=1 from a restore, a search or log link, or a module-specific query key.
            If sender.Request.QueryString("PVR") IsNot Nothing AndAlso sender.Request.QueryString("PVR") = "1" Then
                Return True
            Else
                If sender.Request.QueryString("requestFromSearch") IsNot Nothing OrElse sender.Request.QueryString("LogPage") IsNot Nothing Then
                    Return True
                End If
                Select Case sendermodule
                    Case sendermodule.TimeExpense
                        If sender.Request.QueryString("destinationpage") IsNot Nothing Then
                            ' TimeExpense also records itself as DetailPage here.
                            System.Web.HttpContext.Current.Session("DetailPage") = sendermodule.ToString
                            Return True
                        End If
                    Case sendermodule.Contacts
                        If sender.Request.QueryString("List") IsNot Nothing Then
                            Return True
                        End If
                        If sender.Request.QueryString("AssignContact") IsNot Nothing Then
                            Return True
                        End If
                    Case sendermodule.Calendar
                        If sender.Request.QueryString("SelectedTab") IsNot Nothing Then
                            ' For Calendar, a SelectedTab of "Calendar" does not count as a
                            ' target.
                            If sender.Request.QueryString("SelectedTab") <> "Calendar" Then
                                Return True
                            End If
                        End If

                    Case sendermodule.Projects
                        If sender.Request.QueryString("_setTab") IsNot Nothing Then
                            Return True
                        End If
                        If sender.Request.QueryString("ListType") IsNot Nothing Then
                            Return True
                        End If

                    Case sendermodule.BillingPayments
                        If sender.Request.QueryString("SelTab") IsNot Nothing Then
                            Return True
                        End If

                End Select
            End If

            ' Otherwise the answer depends on the DetailPage session value set by
            ' gf_SetUserPageView; an exception reaches the end of the function, which returns
            ' False as the Boolean default.
            If System.Web.HttpContext.Current.Session("DetailPage") IsNot Nothing AndAlso _
                   System.Web.HttpContext.Current.Session("DetailPage") = sendermodule.ToString Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
        End Try
    End Function

    Public Shared Function gf_flag_maintain_state(ByRef sender As Page) As Boolean
        Try

            Dim _UserID As Object

            ' The flag is read once per session and cached in maintain_state; a missing or empty
            ' entry triggers the query for the current user.
            If sender.Session("maintain_state") Is Nothing OrElse String.IsNullOrEmpty(sender.Session("maintain_state").ToString) Then
                _UserID = "SELECT isnull(flag_maintain_state,0) FROM [user_table] WHERE [user_id] = '" & lf_SqlValue(sender.Session("gs_user_id")) & "';"

                sender.Session("maintain_state") = mdlData.gf_ExecuteQueryScalar(_UserID, CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
            End If

            ' Accepts "1" or "True", so both a numeric and a Boolean result of the scalar query
            ' count as on.
            Return (sender.Session("maintain_state").ToString() = "1" OrElse sender.Session("maintain_state").ToString() = "True")
        Catch ex As Exception
            ' Any failure, including a Nothing result, reads as off, and the next call queries
            ' again while the entry is still empty.
            Return False
        End Try
    End Function
#End Region

#End Region

End Class
