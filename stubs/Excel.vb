' Stand-in for Excel, the host program, which can't run here: the members RegCell calls, on a
' workbook loaded from a folder of tab-separated files (one a sheet, in name order), shown plainly
' in a window under the "Worksheet Menu Bar". Indexes are 1-based as in Excel.
Namespace Microsoft.Office.Interop.Excel

    Public Enum XlInsertShiftDirection
        xlShiftDown = -4121
    End Enum

    Public Class OLEObject
        Public [Object] As Object
    End Class

    Public Class Range
        Dim _sheet As Worksheet
        Dim _column As Integer

        ''' <summary>0 for a whole column; _column is 0 for a whole row.</summary>
        Public ReadOnly Row As Integer

        Friend Sub New(ByVal aSheet As Worksheet, ByVal aRow As Integer, ByVal aColumn As Integer)
            _sheet = aSheet
            Row = aRow
            _column = aColumn
        End Sub

        Public ReadOnly Property Value As Object
            Get
                If Row > _sheet._rows.Count Then Return Nothing
                Return _sheet._rows(Row - 1)(_column - 1)
            End Get
        End Property

        Public ReadOnly Property Text As String
            Get
                Return If(Value Is Nothing, "", CStr(Value))
            End Get
        End Property

        Public Function Find(ByVal what As String) As Range
            ' As Excel does by default: the search starts after the first cell and wraps round to it.
            Dim vCount As Integer = _sheet._rows.Count
            For i As Integer = 1 To vCount
                Dim vCell As New Range(_sheet, i Mod vCount + 1, _column)
                If vCell.Text.IndexOf(what, StringComparison.OrdinalIgnoreCase) >= 0 Then Return vCell
            Next
            Return Nothing
        End Function

        Public Sub Insert(ByVal Shift As XlInsertShiftDirection)
            ' Below the last row there is nothing to move down.
            If Row <= _sheet._rows.Count Then _sheet._rows.Insert(Row - 1, New Object(Worksheet.cColumns - 1) {})
        End Sub

        Public Sub Copy(ByVal Destination As Range)
            Array.Copy(_sheet.RowValues(Row), Destination._sheet.RowValues(Destination.Row), Worksheet.cColumns)
        End Sub

        Public Sub Activate()
            _sheet.ActiveRow = Row
        End Sub
    End Class

    Public Class Worksheet
        Friend Const cColumns As Integer = 256
        Friend _rows As New List(Of Object())
        Friend ActiveRow As Integer = 1

        Public OLEObjects As New Dictionary(Of String, OLEObject)

        Friend Function RowValues(ByVal aRow As Integer) As Object()
            Do While _rows.Count < aRow
                _rows.Add(New Object(cColumns - 1) {})
            Loop
            Return _rows(aRow - 1)
        End Function

        Public Property Cells(ByVal aRow As Integer, ByVal aColumn As Integer) As Object
            Get
                Return New Range(Me, aRow, aColumn)
            End Get
            Set(ByVal value As Object)
                RowValues(aRow)(aColumn - 1) = value
            End Set
        End Property

        Public Function Columns(ByVal aAddress As String) As Range
            Return New Range(Me, 0, Asc(aAddress(0)) - Asc("A") + 1)
        End Function

        Public Function Rows(ByVal aRow As Integer) As Range
            Return New Range(Me, aRow, 0)
        End Function
    End Class

    Public Class Workbook
        Public Event Open()
        Public Event BeforeClose(ByRef Cancel As Boolean)

        Dim _sheets As New List(Of Worksheet)

        Public ActiveSheet As Object

        Public Sub New(ByVal aFolder As String)
            For Each vFile As String In Directory.GetFiles(aFolder, "*.tsv").OrderBy(Function(f) f)
                Dim vSheet As New Worksheet
                For Each vLine As String In File.ReadAllLines(vFile)
                    Dim vValues() As String = vLine.Split(ControlChars.Tab)
                    Dim vRow() As Object = vSheet.RowValues(vSheet._rows.Count + 1)
                    For c As Integer = 0 To vValues.Length - 1
                        If vValues(c) <> "" Then vRow(c) = vValues(c)
                    Next
                Next
                _sheets.Add(vSheet)
            Next
            ActiveSheet = _sheets(0)
        End Sub

        Public Function Worksheets(ByVal aIndex As Integer) As Worksheet
            Return _sheets(aIndex - 1)
        End Function

        Public Sub RaiseOpen()
            RaiseEvent Open()
        End Sub

        ''' <summary>Raises BeforeClose; True when no handler cancelled.</summary>
        Public Function Close() As Boolean
            Dim vCancel As Boolean = False
            RaiseEvent BeforeClose(vCancel)
            Return Not vCancel
        End Function
    End Class

    Public Class Application
        Dim _commandBars As New Dictionary(Of String, Office.Core.CommandBar)

        Public Function CommandBars(ByVal aName As String) As Office.Core.CommandBar
            If Not _commandBars.ContainsKey(aName) Then _commandBars(aName) = New Office.Core.CommandBar
            Return _commandBars(aName)
        End Function

        ''' <summary>Shows the workbook's window until it is closed.</summary>
        Public Sub Run(ByVal aWorkbook As Workbook)
            System.Windows.Forms.Application.Run(New Window(Me, aWorkbook))
        End Sub
    End Class

End Namespace
