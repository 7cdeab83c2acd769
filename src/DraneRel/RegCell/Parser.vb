' Imports text into an Excel workbook by matching it against template rows on the first worksheet
' and writing a filled-in copy of the matching template as a new record row. Init binds the data,
' options and replacement sheets by position from _workbook, so it must run before the other
' members. Parse stores the text and applies the body substitutions. It then picks the first
' template in the contiguous template block whose key phrase matches and whose extracted date
' falls in its range, inserts a copy of it and fills the copy's user-defined columns from the
' regular expressions held in its cells. _text, _date and _rowTemplate are set during Parse and
' read by the helpers it calls.
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop.Excel
Namespace DraneRel.RegCell
Public Class Parser

    Const cTypeSign As String = "type"
    Const cTemplateSign As String = "template"
    Const cRecordSign As String = "record"

    ''' <summary>
    ''' Cells holding a pattern carry this prefix, and the optional digits pick which match to use:
    ''' "rx2:Total (\d+)" takes match index 2 of "Total (\d+)", and a bare "rx:" takes index 0.
    ''' </summary>
    Const cRegExpPrefix As String = "rx(\d*):"

    Const cTypeDate As String = "date"
    Const cTypeFloat As String = "float"
    ''' <summary>
    ''' A column whose type cell is blank is read as text, because in VB an empty cell value
    ''' compares equal to the empty string.
    ''' </summary>
    Const cTypeString As String = ""

    Const cSignColumn As Integer = 1
    Const cNameColumn As Integer = 2
    Const cDate1Column As Integer = 3
    Const cDate2Column As Integer = 4
    Const cKeyPhraseColumn As Integer = 5
    Const cFloatFormatColumn As Integer = 6
    Const cDateColumn As Integer = 7
    Const cBodyColumn As Integer = 8
    Const cUserDefinedColumnsStart As Integer = 27 '=AA
    Const cMaxColumnsCount As Integer = 100 'CV

    Const cSysDomain As String = "system"
    Const cMonthSection As String = "month"

    Const cBodyDomain As String = "body"
    Const cFieldDomain As String = "field"

    ''' <summary>
    ''' Set by IsTemplateMatch for the chosen template and written into the new record's date column
    ''' by Parse.
    ''' </summary>
    Dim _date As Date
    Dim _match As Boolean
    Dim _rowType As Integer
    Dim _rowName As Integer
    ''' <summary>
    ''' Row of the matched template; RegExpMatchToFloat reads its separator cell, so this must be
    ''' set before ProcessRow runs.
    ''' </summary>
    Dim _rowTemplate As Integer
    Dim _recordNum As Integer
    ''' <summary>
    ''' Stays 0 until a Parse succeeds, which makes ActivateLastImported do nothing.
    ''' </summary>
    Public _lastRow As Integer = 0
    Dim _recordNumStep As Integer
    Dim _bodyImport As Boolean

    Dim _text As String

    Dim _wsData As Worksheet
    Dim _wsOptions As Worksheet
    Dim _wsReplacement As Worksheet

    Public _workbook As Workbook

    Public Declare Sub DoParse1 Lib "Parser.dll" (ByRef aPos As Integer)
    Public Declare Sub DoParse2 Lib "Parser.dll" (ByRef aPos As Integer, aStep As Integer)
    Public Declare Sub CheckReg Lib "Parser.dll" ()

    Private ReadOnly Property Replacement(ByVal Domain As String, ByVal Section As String, ByVal Key As String) As String
        Get
            Dim vRow As Integer
            Dim vResult As String = ""

            ' A domain absent from column A yields Nothing, which becomes 0 and skips the scan; a
            ' hit in row 1 is also skipped.
            vRow = If(_wsReplacement.Columns("A:A").Find(Domain)?.Row, 0)
            If vRow > 1 Then
                ' Rows of one domain must be contiguous, because the scan stops at the first row
                ' with another domain or at the first hit; with no hit the result stays "".
                Do While vResult = "" And _wsReplacement.Cells(vRow, 1).Text.ToLower = Domain.ToLower
                    If _wsReplacement.Cells(vRow, 2).Text.ToLower = Section.ToLower And _wsReplacement.Cells(vRow, 3).Text.ToLower = Key.ToLower Then
                        vResult = _wsReplacement.Cells(vRow, 4).Value
                    End If
                    vRow = vRow + 1
                Loop
            End If

            Return vResult
        End Get
    End Property

    ''' <summary>
    ''' Reads or writes column B on the options row whose column A holds Name; the name must exist
    ''' there, or Find returns Nothing and the access fails.
    ''' </summary>
    Default Public Property Options(ByVal Name As String) As String
        Get
            Return _wsOptions.Cells(_wsOptions.Columns("A:A").Find(Name).Row, 2).Value
        End Get

        Set(ByVal value As String)
            _wsOptions.Cells(_wsOptions.Columns("A:A").Find(Name).Row, 2) = value
        End Set
    End Property

    Public Sub ActivateLastImported()
        If _lastRow <> 0 Then _wsData.Rows(_lastRow).Activate()
    End Sub

    Private Sub BodyReplacement()
        Dim vRow As Integer
        vRow = If(_wsReplacement.Columns("A:A").Find(cBodyDomain)?.Row, 0)
        If vRow > 1 Then
            ' As in Replacement, this compare ignores case. Substitutions run in sheet
            ' order, so a later row acts on text already changed by earlier ones.
            Do While _wsReplacement.Cells(vRow, 1).Text.ToLower = cBodyDomain
                ' Column B is not consulted here; every occurrence of column C's text in _text
                ' becomes column D's text.
                _text = _text.Replace(_wsReplacement.Cells(vRow, 3).Text, _wsReplacement.Cells(vRow, 4).Text)
                vRow = vRow + 1
            Loop
        End If
    End Sub

    Private Function CreateDate(ByVal aYear As String, ByVal aMonth As String, ByVal aDay As String) As Date
        Dim vYear As Integer, vMonth As Integer, vDay As Integer

        Try
            vYear = Convert.ToInt16(aYear)
            ' Years below 1000 map into the 2000s, so "24" becomes 2024, while a four-digit year
            ' passes through.
            If vYear < 1000 Then vYear = vYear + 2000
            vDay = Convert.ToInt16(aDay)
            Try
                vMonth = Convert.ToInt16(aMonth)
            Catch
                ' A non-numeric month, such as a name, is translated through the system/month
                ' replacement rows; an unknown name gives "", whose conversion fails, so the outer
                ' Catch returns today.
                vMonth = Convert.ToInt16(Replacement(cSysDomain, cMonthSection, aMonth))
            End Try
            Return New Date(vYear, vMonth, vDay)
        Catch
            Return Date.Today
        End Try
    End Function

    Private Function FindFirstTemplate() As Integer
        ' At least one template row must exist; templates are scanned downward from this row.
        Return _wsData.Columns("A:A").Find(cTemplateSign).Row
    End Function

    Private Function IsTemplate(ByVal aRow As Integer) As Boolean
        Return cTemplateSign = _wsData.Cells(aRow, cSignColumn).Value
    End Function

    ''' <summary>
    ''' A template matches when its column E pattern, used as-is without the rx prefix, hits _text
    ''' at least once and the date lies between columns C and D inclusive.
    ''' </summary>
    Private Function IsTemplateMatch(ByVal aRow As Integer) As Boolean
        Dim vMatch As Boolean = False
        Dim vRegExpMatch As MatchCollection = RegExpEval(_wsData.Cells(aRow, cKeyPhraseColumn).Text)
        Dim vDateRegExp As String
        Dim i As Integer

        Dim vIsTemplateMatch As Boolean = vRegExpMatch.Count <> 0
        If vIsTemplateMatch Then
            ' The date stays today if column G holds no rx pattern or the pattern has too few
            ' matches for the requested index.
            _date = Date.Today
            ' Column G's pattern must use the named groups year, month and day, which
            ' RegExpMatchToDate reads.
            vDateRegExp = RegExpExtract(_wsData.Cells(aRow, cDateColumn).Text, i)
            If vDateRegExp <> "" Then
                vRegExpMatch = RegExpEval(vDateRegExp)
                If (vRegExpMatch.Count > i) Then _date = RegExpMatchToDate(vRegExpMatch, i)
            End If
            Dim vDate1 As Date = _wsData.Cells(aRow, cDate1Column).Value
            Dim vDate2 As Date = _wsData.Cells(aRow, cDate2Column).Value
            vMatch = (vDate1 <= _date) And (_date <= vDate2)
        End If

        Return vIsTemplateMatch And vMatch
    End Function

    Private Sub TemplateCopy(ByVal aSrcRow As Integer, ByVal aDstRow As Integer)
        ' Inserting first shifts the rows at and below aDstRow down, so existing records are kept;
        ' in Parse the source row lies above aDstRow, so its index does not move.
        _wsData.Rows(aDstRow).Insert(XlInsertShiftDirection.xlShiftDown)
        _wsData.Rows(aSrcRow).Copy(_wsData.Rows(aDstRow))
        _wsData.Cells(aDstRow, cSignColumn) = cRecordSign
    End Sub

    ''' <summary>
    ''' Returns the text without its rx prefix, or "" when there is no prefix, which callers treat
    ''' as no pattern; aItem gets the prefix number, or 0 when it is absent or not convertible.
    ''' </summary>
    Private Function RegExpExtract(ByVal aStr As String, ByRef aItem As Integer) As String
        aItem = 0
        Dim vMatch As Match = Regex.Match(aStr, cRegExpPrefix)
        If vMatch.Success Then
            Dim vItemStr As String = vMatch.Groups(1).Value
            Dim vPrefixStr As String = vMatch.Groups(0).Value
            Try
                If vItemStr <> "" Then aItem = Convert.ToInt16(vItemStr)
            Catch

            End Try
            ' The prefix is found anywhere in the string, and only that occurrence is cut out.
            Return aStr.Remove(vMatch.Index, vPrefixStr.Length)
        Else
            Return ""
        End If
    End Function

    Private Function RegExpOptions() As RegexOptions
        ' Multiline lets ^ and $ anchor at each line of the text, not only at its ends.
        Return (RegexOptions.Multiline Or RegexOptions.IgnoreCase)
    End Function

    Private Function RegExpEval(ByVal aStr As String) As MatchCollection
        ' The search always runs over _text, so patterns see the text after body substitution.
        Return Regex.Matches(_text, aStr, RegExpOptions)
    End Function

    Private Function RegExpMatchToDate(ByVal aMatch As MatchCollection, ByVal aItem As Integer) As Date
        Return CreateDate(aMatch(aItem).Groups("year").Value, aMatch(aItem).Groups(cMonthSection).Value, aMatch(aItem).Groups("day").Value)
    End Function

    Private Function RegExpMatchToFloat(ByVal aMatch As MatchCollection, ByVal aItem As Integer) As Double
        Dim vComma As String
        Dim vStr As String = aMatch(aItem).Groups(1).Value
        vComma = _wsData.Cells(_rowTemplate, cFloatFormatColumn).Value
        ' Column F names the decimal separator used in the text, which is swapped for the current
        ' culture's one; for example, "12,50" with "," in F under a "." culture becomes 12.5.
        If vComma <> "" Then vStr = vStr.Replace(vComma, System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator)
        Return Convert.ToDouble(vStr)
    End Function

    Private Function RegExpMatchToString(ByVal aMatch As MatchCollection, ByVal aItem As Integer) As String
        ' Patterns for text and float columns must capture the value in group 1.
        Return aMatch(aItem).Groups(1).Value
    End Function

    Private Function ProcessRow(ByVal aRow As Integer) As Boolean
        If aRow = 0 Then Return False
        ' All 74 columns from AA through CV are visited, and cells without a pattern are left
        ' unchanged.
        For c As Integer = cUserDefinedColumnsStart To cMaxColumnsCount
            ProcessCell(aRow, c)
        Next
        Return True
    End Function

    Private Function ProcessCell(ByVal aRow As Integer, ByVal aCol As Integer) As Boolean
        Dim vItem As Integer
        ' The pattern is read from the new record row itself, which still holds the template's
        ' cells copied by TemplateCopy.
        Dim vRegExp As String = RegExpExtract(Trim(_wsData.Cells(aRow, aCol).Value), vItem)
        If vRegExp <> "" Then
            Dim vRegExpResult As MatchCollection = RegExpEval(vRegExp)
            If (vRegExpResult.Count <> 0) Then
                ' A type other than date, float or blank writes no extracted value.
                Dim vType As String = _wsData.Cells(_rowType, aCol).Value
                Dim vName As String = _wsData.Cells(_rowName, aCol).Value
                Try
                    If vType = cTypeDate Then _wsData.Cells(aRow, aCol) = RegExpMatchToDate(vRegExpResult, vItem)
                    If vType = cTypeFloat Then _wsData.Cells(aRow, aCol) = RegExpMatchToFloat(vRegExpResult, vItem)
                    If vType = cTypeString Then _wsData.Cells(aRow, aCol) = RegExpMatchToString(vRegExpResult, vItem)
                    ' Field replacements use the column name as section and the displayed value as
                    ' key, and a non-empty result overwrites the cell.
                    Dim rpl As String = Replacement(cFieldDomain, vName, _wsData.Cells(aRow, aCol).Text)
                    If rpl <> "" Then
                        _wsData.Cells(aRow, aCol) = rpl
                    End If
                Catch
                    ' Any failure, such as a match index beyond the match count or an unparsable
                    ' number, blanks the cell.
                    _wsData.Cells(aRow, aCol) = ""
                End Try
            Else
                _wsData.Cells(aRow, aCol) = ""
            End If
        End If

        Return True
    End Function

    Public Function Parse(ByVal aText As String) As Boolean
        Dim vRow As Integer

        _text = aText
        BodyReplacement()
        ' The type row must exist in column A, and column names come from row 1.
        _rowType = _wsData.Columns("A:A").Find(cTypeSign).Row
        _rowName = 1

        _match = False
        _rowTemplate = FindFirstTemplate()
        vRow = _rowTemplate
        ' Only the contiguous block of template rows starting at the first one is tried, and the
        ' first match wins.
        Do While IsTemplate(_rowTemplate)
            _match = IsTemplateMatch(_rowTemplate)
            If _match Then Exit Do
            _rowTemplate = _rowTemplate + 1
        Loop
        If Not _match Then Return False

        ' The new record goes below the templates and the records imported before it.
        Do While _wsData.Cells(vRow, cSignColumn).Text <> ""
            vRow = vRow + 1
        Loop
        TemplateCopy(_rowTemplate, vRow)
        ' This overwrites the copied date pattern with the date found while matching.
        _wsData.Cells(vRow, cDateColumn) = _date
        ' This must follow the copy, because it reads the patterns from the copied cells and
        ' replaces them with extracted values.
        ProcessRow(vRow)
        _lastRow = vRow
        Return True
    End Function

    Public Sub Init()
        ' The sheets are bound by position, and _workbook must be assigned before this call.
        _wsData = _workbook.Worksheets(1)
        _wsOptions = _workbook.Worksheets(2)
        _wsReplacement = _workbook.Worksheets(3)
    End Sub

End Class
End Namespace
