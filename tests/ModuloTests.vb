Imports System.IO
Imports OfficeOpenXml
Imports schedaCosto
Imports Xunit

Public Class ModuloTests

    ''' <summary>
    ''' Each inner array becomes one row starting at column A; an empty array leaves that row blank.
    ''' </summary>
    Private Function NewSheet(ParamArray righe As String()()) As ExcelWorksheet
        Dim ws = New ExcelPackage().Workbook.Worksheets.Add("s")
        For r As Integer = 0 To righe.Length - 1
            For c As Integer = 0 To righe(r).Length - 1
                ws.Cells(r + 1, c + 1).Value = righe(r)(c)
            Next
        Next
        Return ws
    End Function

    <Fact>
    Sub GetDTReadsTheQueryRows()
        ' Column names keep the query's order, while qta comes back as a number, hence CInt.
        Dim dt = ndGetDT("SELECT 'A01' AS codice, 2 AS qta UNION ALL SELECT 'B02', 3")
        Assert.Equal({"codice", "qta"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("B02", dt.Rows(1)("codice"))
        Assert.Equal(3, CInt(dt.Rows(1)("qta")))
    End Sub

    <Fact>
    Sub ReplaceTableFillsTheTemplateRowOncePerRecord()
        ' Row 2 is the template; the blank row 3 and "fine" in row 4 show what happens below it.
        Dim ws = NewSheet({"N."}, {"$nr$", "$codice$", "$qta$"}, {}, {"fine"})
        Dim nr As Integer = 5
        ' "Codice" still fills "$codice$", so name matching ignores case; nr goes 5, 6 into column
        ' A, ends at 7, and numbers come back as Long.
        ndReplaceTable(ws, 2, ndGetDT("SELECT 'A01' AS Codice, 2 AS qta UNION ALL SELECT 'B02', 3"), nr)
        Assert.Equal(7, nr)
        Assert.Equal({5L, "A01", 2L}, {ws.Cells("A2").Value, ws.Cells("B2").Value, ws.Cells("C2").Value})
        Assert.Equal({6L, "B02", 3L}, {ws.Cells("A3").Value, ws.Cells("B3").Value, ws.Cells("C3").Value})
        Assert.Equal("fine", ws.Cells("A4").Value)
        Assert.Null(ws.Cells("A5").Value)

        ' With an empty table nr stays 7, and "fine" moves up from row 4 to row 2.
        ndReplaceTable(ws, 2, New DataTable, nr)
        Assert.Equal(7, nr)
        Assert.Equal("fine", ws.Cells("A2").Value)
    End Sub

    <Fact>
    Sub ReplaceWritesTheWholeCellInTheValueType()
        Dim data As New DateTime(2026, 3, 1)
        ' Each value gets a fresh sheet: whole-number types become Long, Double becomes Decimal,
        ' True becomes "True", DBNull becomes "", and the text around the placeholder is dropped.
        Dim valori As Object() = {data, "nuovo", CShort(4), 7, 1.5D, 2.5, True, DBNull.Value}
        Dim attesi As Object() = {data, "nuovo", 4L, 7L, 1.5D, 2.5D, "True", ""}
        For i As Integer = 0 To valori.Length - 1
            Dim ws = NewSheet({"a $v$ b"})
            ndReplace(ws, "$v$", valori(i), 1, 1, 1, 1)
            Assert.Equal(attesi(i), ws.Cells("A1").Value)
        Next
    End Sub

    <Fact>
    Sub ReplaceLeavesIdAndCellsOutsideTheRange()
        Dim ws = NewSheet({"$id$", "$v$", "$v$"}, {"$v$"})
        ws.Cells("N1").Value = "$v$"
        ws.Cells("D1").Style.Font.Bold = True
        ' "$id$" is left as it is even inside the range.
        ndReplace(ws, "$id$", 1, 1, 1, 1, 1)
        ' The range covers only row 1, columns 1 to 2, so C1 and A2 keep "$v$".
        ndReplace(ws, "$v$", "x", 1, 1, 1, 2)
        ' The row replace reaches C1 but not N1, and it leaves row 2 alone.
        ndReplaceInRow(ws, 1, "$v$", "y")
        Assert.Equal({"$id$", "x", "y", "$v$", "$v$"}, {ws.Cells("A1").Value, ws.Cells("B1").Value, ws.Cells("C1").Value, ws.Cells("A2").Value, ws.Cells("N1").Value})
    End Sub

    <Fact>
    Sub GetRowIndexFindsTheFirstCellStartingWithTheText()
        ' Row 3 is found because B3 starts with "$nr$", while A2 only contains it and row 4 comes
        ' later.
        Dim ws = NewSheet({"titolo"}, {"x $nr$"}, {"", "$nr$ a"}, {"$nr$ b"})
        ws.Cells("B1").Style.Font.Bold = True
        Assert.Equal(3, ndGetRowIndex(ws, "$nr$"))
        Assert.Throws(Of InvalidOperationException)(Function() ndGetRowIndex(ws, "$manca$"))
    End Sub

    <Fact>
    Sub LogAppendsTimestampedLines()
        ' A new temporary folder makes sure log.txt starts empty.
        xlsDestPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(xlsDestPath)
        ndLog("scheda.xlsx", "3 righe")
        ndLog("fine", "")
        ndLog("", "")
        Dim righe = File.ReadAllLines(Path.Combine(xlsDestPath, "log.txt"))
        Assert.Equal(3, righe.Length)
        ' An empty message drops " -> ", and with both parts empty the line is blank.
        Assert.Matches("^\d\d/\d\d/\d{4} \d\d\.\d\d\.\d\d - scheda\.xlsx -> 3 righe$", righe(0))
        Assert.Matches("^\d\d/\d\d/\d{4} \d\d\.\d\d\.\d\d - fine$", righe(1))
        Assert.Equal("", righe(2))
    End Sub

End Class
