' Connects an Excel workbook to a text parser through a custom popup menu on the worksheet menu
' bar. _Startup stores the host application and workbook. When the workbook opens, a parser is
' created, bound to the workbook and initialised, and then the menu and its four buttons are
' built. Text from the clipboard, from an edit dialog or from a file dialog reaches that one
' shared parser. Both parse paths switch the thread culture to en-US and restore it afterwards.
Option Explicit On

Imports System.Windows.Forms
Imports System.Globalization
Imports System.Threading

Imports Office = Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel

Public Class OfficeCodeBehind

    ''' <summary>
    ''' Because the field is WithEvents, assigning a button to it in ThisWorkbook_Open is what
    ''' attaches the matching Click handler below.
    ''' </summary>
    Dim WithEvents MenuItemParseFiles As Office.CommandBarButton

    Friend WithEvents ThisWorkbook As Excel.Workbook

    Dim WithEvents MenuItemRegister As Office.CommandBarButton
    Dim WithEvents MenuItemParse As Office.CommandBarButton
    Dim WithEvents MenuItemParseClipboard As Office.CommandBarButton

    Friend WithEvents ThisApplication As Excel.Application

    ''' <summary>
    ''' Created only in ThisWorkbook_Open and shared by every parse handler, so those handlers
    ''' assume Open has already run.
    ''' </summary>
    Dim _parser As DraneRel.RegCell.Parser
    Dim _form As DraneRel.RegCell.ParseForm
    Dim _formFiles As DraneRel.RegCell.ParseFilesForm

    Dim MainMenuBar As Office.CommandBar
    Dim MenuBarItem As Office.CommandBarControl

    Public Sub _Startup(ByVal application As Object, ByVal workbook As Object)
        Me.ThisApplication = application
        Me.ThisWorkbook = workbook
    End Sub

    Public Sub _Shutdown()
        Me.ThisApplication = Nothing
        Me.ThisWorkbook = Nothing
    End Sub

    ''' <summary>
    ''' Searches whichever sheet is active in the workbook at call time.
    ''' </summary>
    Public Function FindControl(ByVal name As String) As Object
        Return Me.FindControl(name, CType(Me.ThisWorkbook.ActiveSheet, Excel.Worksheet))
    End Function

    ''' <summary>
    ''' Returns the embedded object of the named OLE object, or Nothing whenever the lookup or the
    ''' access throws, such as when no object of that name exists.
    ''' </summary>
    Public Function FindControl(ByVal name As String, ByVal sheet As Excel.Worksheet) As Object
        Dim OLEObj As Excel.OLEObject
        Try
            OLEObj = sheet.OLEObjects(name)
            Return OLEObj.Object
        Catch exc As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Passing True as the last Add argument makes the popup temporary, so it is not kept after
    ''' Excel closes. On error a message box is shown and MenuBarItem keeps its previous value.
    ''' </summary>
    Private Sub InitMenuBarItems(ByVal Caption As String)
        Try
            Me.MainMenuBar = ThisApplication.CommandBars("Worksheet Menu Bar")
            Me.MenuBarItem = Me.MainMenuBar.Controls.Add(Office.MsoControlType.msoControlPopup, , , , True)
            With Me.MenuBarItem
                .Caption = Caption
                .Visible = True
            End With
        Catch exc As Exception
            System.Windows.Forms.MessageBox.Show(exc.Message, exc.Source, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' If Add throws, the error is shown and NewMenuItem is returned still Nothing.
    ''' </summary>
    Private Function CreateButton(ByVal Parent As Office.CommandBarPopup, ByVal Caption As String) As Office.CommandBarButton
        Dim NewMenuItem As Office.CommandBarControl
        Try
            NewMenuItem = Parent.Controls.Add(Office.MsoControlType.msoControlButton, , , , True)
            With NewMenuItem
                .Caption = Caption
                .Visible = True
            End With
        Catch exc As Exception
            System.Windows.Forms.MessageBox.Show(exc.Message, exc.Source, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        CreateButton = NewMenuItem
    End Function

    Private Sub MenuItemParseClipboard_Click(ByVal Ctrl As Office.CommandBarButton, ByRef CancelDefault As Boolean) Handles MenuItemParseClipboard.Click
        ' Only the text format is read, so non-text clipboard contents do nothing.
        If Clipboard.GetDataObject.GetDataPresent(DataFormats.Text) Then
            Me.ParseText(Clipboard.GetDataObject.GetData(DataFormats.Text).ToString)
        End If
    End Sub

    Private Sub MenuItemParseFiles_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles MenuItemParseFiles.Click
        Dim cultOld As CultureInfo

        ' The form is created once and reused, but it is handed the current parser on every click.
        If (_formFiles Is Nothing) Then _formFiles = New DraneRel.RegCell.ParseFilesForm
        _formFiles._parser = Me._parser
        With Thread.CurrentThread
            cultOld = .CurrentCulture
            Try
                ' Switching to en-US makes culture-dependent number and date handling in the
                ' dialog and parser use en-US rules. Finally restores the user's culture even if
                ' either call throws.
                .CurrentCulture = New CultureInfo("en-US")
                _formFiles.ShowDialog()
                ' Runs after the dialog closes, whatever result it returned.
                _parser.ActivateLastImported()
            Finally
                .CurrentCulture = cultOld
            End Try
        End With

    End Sub

    Private Sub MenuItemParse_Click(ByVal Ctrl As Office.CommandBarButton, ByRef CancelDefault As Boolean) Handles MenuItemParse.Click
        If (_form Is Nothing) Then _form = New DraneRel.RegCell.ParseForm
        ' Clipboard text replaces the box contents. Otherwise the reused form keeps the text from
        ' its last use.
        If Clipboard.GetDataObject.GetDataPresent(DataFormats.Text) Then
            _form.tbText.Text = Clipboard.GetDataObject.GetData(DataFormats.Text).ToString
        End If
        ' Text is parsed only when the dialog closes with OK.
        If _form.ShowDialog = DialogResult.OK Then
            Me.ParseText(_form.tbText.Text)
        End If
    End Sub

    Private Sub MenuItemRegister_Click(ByVal Ctrl As Office.CommandBarButton, ByRef CancelDefault As Boolean) Handles MenuItemRegister.Click
        DraneRel.RegCell.Parser.CheckReg()
    End Sub

    Private Sub ParseText(ByVal text As String)
        Dim cultOld As CultureInfo

        ' Empty or whitespace-only text is ignored, with no message shown.
        If Trim(text) <> "" Then
            Dim Result As Boolean

            With Thread.CurrentThread
                cultOld = .CurrentCulture
                Try
                    .CurrentCulture = New CultureInfo("en-US")
                    ' The result is stored so that the message box appears only after the original
                    ' culture is back.
                    Result = _parser.Parse(text)
                Finally
                    .CurrentCulture = cultOld
                End Try
            End With
            If Result Then
                MessageBox.Show("Import is OK", "RegCell", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("Import fails", "RegCell", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    Private Sub ThisWorkbook_Open() Handles ThisWorkbook.Open
        Dim LCID As Integer = System.Threading.Thread.CurrentThread.CurrentCulture.LCID
        Dim LCIDOrig As Integer = New System.Globalization.CultureInfo("en-US").LCID

        If LCID <> LCIDOrig Then
        End If

        ' The workbook is assigned before Init is called, so it is already in place when Init
        ' runs.
        _parser = New DraneRel.RegCell.Parser
        _parser._workbook = ThisWorkbook
        _parser.Init()

        ' The popup must exist before the buttons, because CreateButton adds them to MenuBarItem.
        ' The ampersand makes R the menu's access key.
        Me.InitMenuBarItems("&RegCell")

        'Create MenuBarItems
        Me.MenuItemParseClipboard = Me.CreateButton(MenuBarItem, "Parse clipboard")
        Me.MenuItemParse = Me.CreateButton(MenuBarItem, "Parse...")
        Me.MenuItemParseFiles = Me.CreateButton(MenuBarItem, "Parse Files...")
        Me.MenuItemRegister = Me.CreateButton(MenuBarItem, "Register...")

    End Sub

    Private Sub ThisWorkbook_BeforeClose(ByRef Cancel As Boolean) Handles ThisWorkbook.BeforeClose
        ' Always lets the workbook close.
        Cancel = False
    End Sub
End Class
