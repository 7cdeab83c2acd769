Public Class RegCellTests

    ''' <summary>
    ''' The placeholders are date, period and amount, in that order, so Notice reorders its
    ''' arguments to fit.
    ''' </summary>
    Const cNotice As String = "Payment notice" & vbLf & "Date: {0}" & vbLf & "Period: {1}" & vbLf & "Amount: {2} EUR" & vbLf & "Payer: John Smith"

    Dim _application As New Excel.Application
    Dim _workbook As New Workbook(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RegCell"))
    Dim _data As Worksheet = _workbook.Worksheets(1)

    Private Function Notice(ByVal aDate As String, ByVal aAmount As String, Optional ByVal aPeriod As String = "01.02.2026 - 28.02.2026") As String
        Return String.Format(cNotice, aDate, aPeriod, aAmount)
    End Function

    Private Function Start() As Dranerel.RegCell.OfficeCodeBehind
        Dim vCodeBehind As New Dranerel.RegCell.OfficeCodeBehind
        vCodeBehind._Startup(_application, _workbook)
        _workbook.RaiseOpen()
        Return vCodeBehind
    End Function

    Private Function NewParser() As Parser
        Dim vParser As New Parser With {._workbook = _workbook}
        vParser.Init()
        ' Init runs under the thread's earlier culture. Every Parse call after this runs under
        ' en-US, whatever the machine's culture is.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Return vParser
    End Function

    <Fact>
    Public Sub StartAddsTheRegCellMenu()
        Start()
        ' Single throws unless Start added exactly one control to the bar.
        Dim vPopup As CommandBarPopup = _application.CommandBars("Worksheet Menu Bar").Controls.Single()
        Assert.Equal("&RegCell", vPopup.Caption)
        Assert.Equal({"Parse clipboard", "Parse...", "Parse Files...", "Register..."}, vPopup.Controls.Select(Function(c) c.Caption))
        ' The fourth control is Register...; the test only requires that clicking it doesn't
        ' throw.
        CType(vPopup.Controls(3), CommandBarButton).Execute()
    End Sub

    <Fact>
    Public Sub CloseIsLetThrough()
        Dim vCodeBehind = Start()
        ' No handler cancels BeforeClose, so Close returns True.
        Assert.True(_workbook.Close())
        vCodeBehind._Shutdown()
    End Sub

    <Fact>
    Public Sub FindControlFindsTheControlByName()
        Dim vCodeBehind = Start()
        Dim vControl As New TextBox
        _data.OLEObjects.Add("tbNote", New OLEObject With {.Object = vControl})
        Assert.Same(vControl, vCodeBehind.FindControl("tbNote"))
        ' A name with no OLEObject on sheet 1 gives Nothing rather than an error.
        Assert.Null(vCodeBehind.FindControl("tbOther"))
    End Sub

    <Fact>
    Public Sub ParseImportsRecordsBelowTheTemplates()
        Dim vParser = NewParser()
        Assert.True(vParser.Parse(Notice("15 March 2026", "1234,50")))
        Assert.True(vParser.Parse(Notice("16 March 2026", "7,25")))
        Assert.False(vParser.Parse("Hello"))
        ' The two notices fill rows 5 and 6, and the failed text leaves row 7 empty.
        Assert.Equal({"record", "record", ""}, {_data.Cells(5, 1).Text, _data.Cells(6, 1).Text, _data.Cells(7, 1).Text})
        Assert.Equal(#3/15/2026#, _data.Cells(5, 7).Value)
        ' With "1234,50", the comma is read as the decimal separator, giving 1234.5.
        Assert.Equal(1234.5, _data.Cells(5, 27).Value)
        Assert.Equal("John Smith", _data.Cells(5, 28).Value)
        Assert.Equal(7.25, _data.Cells(6, 27).Value)
    End Sub

    <Fact>
    Public Sub TemplateIsChosenByTheTextsDate()
        Dim vParser = NewParser()
        vParser.Parse(Notice("31 December 2025", "12.50"))
        vParser.Parse(Notice("1 January 2026", "12,50"))
        ' The date picks the template: 31 December 2025 takes the "to 2025" row and 1 January 2026
        ' takes "from 2026". The amounts "12.50" and "12,50" both give 12.5.
        Assert.Equal({"Payment notice to 2025", "Payment notice from 2026"}, {_data.Cells(5, 2).Value, _data.Cells(6, 2).Value})
        Assert.Equal({12.5, 12.5}, {_data.Cells(5, 27).Value, _data.Cells(6, 27).Value})
        ' With this pattern in row 4, column 7, the third record's date comes from the dotted
        ' period dates: 15 March gives way to 28.02.2026.
        _data.Cells(4, 7) = "rx1:(?<day>\d+)\.(?<month>\d+)\.(?<year>\d+)"
        vParser.Parse(Notice("15 March 2026", "1,00"))
        Assert.Equal(#2/28/2026#, _data.Cells(7, 7).Value)
    End Sub

    <Fact>
    Public Sub FieldsTakeTheirMatchAndSubstitution()
        Dim vParser = NewParser()
        vParser.Parse(Notice("15 March 2026", "1,00"))
        vParser.Parse(Notice("15 March 2026", "1,00", "01.02.2026"))
        Assert.Equal(#2/28/2026#, _data.Cells(5, 29).Value)
        ' A period with a single date leaves column 29 empty.
        Assert.Equal("", _data.Cells(6, 29).Text)
        Assert.Equal("euro", _data.Cells(5, 30).Value)
        _workbook.Worksheets(3).Cells(4, 1) = ""
        _data.Cells(4, 6) = ""
        vParser.Parse(Notice("15 March 2026", "1"))
        ' Once these two cells are blanked, "1" gives 1.0 and column 30 keeps "EUR" instead of
        ' "euro".
        Assert.Equal({1.0, "EUR"}, {_data.Cells(7, 27).Value, _data.Cells(7, 30).Value})
    End Sub

    <Fact>
    Public Sub BodySubstitutionsRunBeforeMatching()
        Dim vParser = NewParser()
        Assert.True(vParser.Parse(Notice("15 March 2026", "3,75").Replace("Payment notice", "Payment advice").Replace("Amount:", "Sum:")))
        Assert.Equal(3.75, _data.Cells(5, 27).Value)
        _workbook.Worksheets(3).Cells(2, 1) = ""
        _workbook.Worksheets(3).Cells(3, 1) = ""
        ' After the two substitution rows on sheet 3 are cleared, the unchanged notice still
        ' parses.
        Assert.True(vParser.Parse(Notice("15 March 2026", "3,75")))
    End Sub

    <Fact>
    Public Sub OptionsAreReadAndWrittenByName()
        Dim vParser = NewParser()
        vParser("version") = "2"
        ' The option "version" is stored on sheet 2, at row 2, column 2.
        Assert.Equal("2", _workbook.Worksheets(2).Cells(2, 2).Value)
        Assert.Equal("2", vParser("version"))
    End Sub

    <Fact>
    Public Sub ParseFilesFormImportsEachFile()
        Dim vFiles() As String = {Path.GetTempFileName(), Path.GetTempFileName()}
        File.WriteAllText(vFiles(0), Notice("15 March 2026", "1,00"))
        File.WriteAllText(vFiles(1), "Hello")
        Using vForm As New ParseFilesForm With {._parser = NewParser()}
            For Each vFile As String In vFiles
                ' Rows are added directly, skipping the file dialog that btnAdd opens.
                vForm.lvFiles.Items.Add(vFile).SubItems.Add("")
            Next
            AddHandler vForm.Shown, Sub()
                                        ' Clicking Close after Parse ends ShowDialog, so the
                                        ' assertions run once both files are done.
                                        vForm.btnParse.PerformClick()
                                        vForm.btnClose.PerformClick()
                                    End Sub
            vForm.ShowDialog()
            Assert.Equal({"OK", "fails"}, vForm.lvFiles.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text))
        End Using
        ' Only the parsed notice became a record, so row 6 stays empty.
        Assert.Equal({"record", ""}, {_data.Cells(5, 1).Text, _data.Cells(6, 1).Text})
    End Sub

    <Fact>
    Public Sub ParseFormAnswersItsButtons()
        Using vForm As New ParseForm
            vForm.tbText.Text = "text"
            AddHandler vForm.Shown, Sub() vForm.btnOk.PerformClick()
            Assert.Equal(DialogResult.OK, vForm.ShowDialog())
            Assert.Equal("text", vForm.tbText.Text)
        End Using
        Using vForm As New ParseForm
            AddHandler vForm.Shown, Sub() vForm.btnCancel.PerformClick()
            Assert.Equal(DialogResult.Cancel, vForm.ShowDialog())
        End Using
    End Sub

End Class
