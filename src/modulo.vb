' Fills worksheet templates with data read over ODBC, and logs progress to a text file. ndGetDT
' runs a query and returns its rows. ndGetRowIndex finds a template row by its leading text.
' ndReplaceTable clones that row once per data row and swaps each $column$ placeholder and a
' running $nr$ counter for real values. xlsDestPath must be set before ndLog runs, since the log
' file lives there.
Imports System.IO
Imports OfficeOpenXml
Imports OfficeOpenXml.Table
Imports System.Data.Odbc
Imports System.Web

Module modulo

    Public xlsDestPath As String

    ''' <summary>
    ''' Appends one timestamped line, or a blank line when msg is empty; details follows " -&gt; "
    ''' only when it is non-empty.
    ''' </summary>
    Sub ndLog(ByVal msg As String, ByVal details As String)

        Dim filename = Path.Combine(xlsDestPath, "log.txt")
        If Not File.Exists(filename) Then
            Using sw As FileStream = File.Create(filename)
            End Using
        End If

        Using writer As StreamWriter = New StreamWriter(filename, True)
            If msg = "" Then
                writer.WriteLine()
            Else
                writer.WriteLine(Now.ToString("dd/MM/yyyy HH.mm.ss") & " - " & msg & IIf(details <> "", " -> " & details, ""))
            End If
        End Using
    End Sub

    Function ndGetRowIndex(ByVal ws As ExcelWorksheet, ByVal testoDaCercare As String)

        ' Empty cells give False. First throws if no cell starts with the
        ' text.
        Return ws.Cells("A:XFD").Where(Function(cell As ExcelRangeBase) If(cell.Value?.ToString.StartsWith(testoDaCercare), False)).Select(Function(cell As ExcelRangeBase) cell).First.Start.Row

    End Function

    ''' <summary>
    ''' Each pass copies row nRowI below itself, fills the original and moves to the copy. Example:
    ''' template at row 5 with two data rows fills rows 5 and 6, leaves an unfilled copy at 7, then
    ''' deletes rows 7 and 8. With no data rows it deletes the template and the row after it. nr is
    ''' ByRef so numbering carries on across calls.
    ''' </summary>
    Sub ndReplaceTable(ByVal ws As ExcelWorksheet, ByVal nRowI As Integer, ByVal dt As DataTable, ByRef nr As Integer)

        For i As Integer = 0 To dt.Rows.Count - 1
            Dim r As DataRow = dt.Rows(i)
            ndInsertRowAfter(ws, nRowI)
            ndReplaceInRow(ws, nRowI, "$nr$", nr)
            nr += 1
            For Each col As DataColumn In r.Table.Columns
                ' Column names are lowercased, so placeholders must be written in lowercase.
                ndReplaceInRow(ws, nRowI, "$" & col.ColumnName.ToLower & "$", r(col.ColumnName))
            Next
            nRowI += 1
        Next
        ndDeleteRow(ws, nRowI, 2)

    End Sub

    Sub ndReplace(ByVal ws As ExcelWorksheet, ByVal valueToSearch As String, ByVal valueToReplace As Object, ByVal fromRow As Integer, ByVal fromCol As Integer, ByVal toRow As Integer, ByVal toCol As Integer)

        ' $id$ is never replaced.
        If valueToSearch = "$id$" Then Exit Sub
        Dim query = ws.Cells(fromRow, fromCol, toRow, toCol).Where(Function(cell As ExcelRangeBase) If(cell.Value?.ToString.Contains(valueToSearch), False)).Select(Function(cell As ExcelRangeBase) cell)
        ndReplace(query, valueToSearch, valueToReplace)
    End Sub
    Sub ndReplaceInRow(ByVal ws As ExcelWorksheet, ByVal row As Integer, ByVal valueToSearch As String, ByVal valueToReplace As Object)

        If valueToSearch = "$id$" Then Exit Sub
        ' Only columns A to M are searched, the same span ndInsertRowAfter copies.
        Dim query = ws.Cells($"A{row}:M{row}").Where(Function(cell As ExcelRangeBase) If(cell.Value?.ToString.Contains(valueToSearch), False)).Select(Function(cell As ExcelRangeBase) cell)
        ndReplace(query, valueToSearch, valueToReplace)
    End Sub
    Sub ndReplace(ByVal query As IEnumerable(Of ExcelRangeBase), ByVal valueToSearch As String, ByVal valueToReplace As Object)

        For Each theCell As ExcelRangeBase In query
            ' The whole cell value is overwritten, not just the placeholder text. The runtime type
            ' of the value picks the cell type: integers become Int64, floating values Decimal,
            ' booleans their text, and DBNull an empty string.
            Select Case valueToReplace.GetType.FullName
                Case "System.DateTime"
                    theCell.Value = valueToReplace
                Case "System.String"
                    theCell.Value = Convert.ToString(valueToReplace)
                Case "System.Int32", "System.Int16", "System.Int64"
                    theCell.Value = Convert.ToInt64(valueToReplace)
                Case "System.Decimal", "System.Double", "System.Single"
                    theCell.Value = Convert.ToDecimal(valueToReplace)
                Case "System.Boolean"
                    theCell.Value = Convert.ToBoolean(valueToReplace).ToString
                Case "System.DBNull"
                    theCell.Value = ""
                Case Else
                    Stop
            End Select
        Next

    End Sub
    Sub ndInsertRowAfter(ByVal ws As ExcelWorksheet, ByVal row As Integer)

        ws.InsertRow(row + 1, 1)
        ' The copy keeps the placeholders, so the next data row can fill it.
        ws.Cells($"A{row}:M{row}").Copy(ws.Cells($"A{row + 1}:M{row + 1}"))

    End Sub

    Sub ndDeleteRow(ByVal ws As ExcelWorksheet, rowFrom As Integer, nRows As Integer)
        ws.DeleteRow(rowFrom, nRows, True)
    End Sub
    Function ndGetDT(ByVal qry As String) As DataTable

        ' Uses the first value of the "odbc" app setting as the connection string.
        Dim ConnectionString = Web.Configuration.WebConfigurationManager.AppSettings.GetValues("odbc")(0)
        Dim dt As New DataTable

        Using conn As New OdbcConnection(ConnectionString)
            conn.Open()
            Dim da As New OdbcDataAdapter(qry, conn)
            da.Fill(dt)
        End Using

        Return dt

    End Function

End Module
