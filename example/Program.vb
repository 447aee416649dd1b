Imports System.IO
Imports OfficeOpenXml
Imports schedaCosto

Module Program

    ' example.exe TEMPLATE DESTDIR QUERY
    Sub Main(ByVal args As String())

        ' xlsDestPath is set first because ndLog writes log.txt into that folder, as the log test
        ' shows.
        xlsDestPath = args(1)
        Using pkg As New ExcelPackage(New FileInfo(args(0)))
            Dim ws As ExcelWorksheet = pkg.Workbook.Worksheets(1)
            Dim nr As Integer = 1
            ndReplaceTable(ws, ndGetRowIndex(ws, "$nr$"), ndGetDT(args(2)), nr)
            ' The range is read after the table is filled, so it covers the rows written for the
            ' records.
            ndReplace(ws, "$data$", Today, ws.Dimension.Start.Row, ws.Dimension.Start.Column, ws.Dimension.End.Row, ws.Dimension.End.Column)

            Dim fileName = Path.GetFileName(args(0))
            pkg.SaveAs(New FileInfo(Path.Combine(xlsDestPath, fileName)))
            ndLog(fileName, nr - 1 & " righe")
        End Using

    End Sub

End Module
