' The start: Excel's part and no more, on the Excel stand-in. It opens the workbook folder named on
' the command line, else the shipped one.
Module Host

    <STAThread>
    Sub Main(ByVal aArgs() As String)
        Dim vFolder As String = If(aArgs.Length > 0, aArgs(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RegCell"))
        Dim vApplication As New Microsoft.Office.Interop.Excel.Application
        Dim vWorkbook As New Microsoft.Office.Interop.Excel.Workbook(vFolder)
        Dim vCodeBehind As New Dranerel.RegCell.OfficeCodeBehind

        vCodeBehind._Startup(vApplication, vWorkbook)
        vWorkbook.RaiseOpen()
        vApplication.Run(vWorkbook)
        vCodeBehind._Shutdown()
    End Sub

End Module
