' Does Excel's part for the tool book: opens it in the stand-in Excel with 検索条件 active, runs
' one of its macros (search, folder or links), then prints what Excel's window would show.
Imports Microsoft.Office.Interop.Excel

Module Program

    Sub Main(args As String())
        ' With no arguments the search macro runs on src/ExcelGreper.xlsx.
        Dim macro = If(args.Length > 0, args(0), "search")
        Dim app As New Application()
        Dim book = app.Workbooks.Open(If(args.Length > 1, args(1), "src/ExcelGreper.xlsx"))
        ' G_MFolderl writes the chosen folder into C8 of whatever sheet is active, so 検索条件 is
        ' activated before any macro runs.
        CType(book.Worksheets("検索条件"), Worksheet).Activate()

        Dim tools As New ExcelGreper.ExcelGreperTools()
        Select Case macro
            Case "search" : tools.selectExcute(app)
            Case "folder" : tools.G_MFolderl(app)
            Case "links" : tools.hyperLinksSet(app)
            Case Else
                Console.Error.WriteLine("usage: Example.exe [search|folder|links] [tool book]")
                Environment.Exit(2)
        End Select

        Print(CType(app.ActiveSheet, Worksheet))
        For Each sheet As Worksheet In book.Worksheets
            ' The result sheet is printed here only when the macro left another sheet active, so
            ' it is never printed twice.
            If sheet.Name = "検索結果" AndAlso sheet IsNot app.ActiveSheet Then Print(sheet)
        Next
    End Sub

    Private Sub Print(sheet As Worksheet)
        Console.WriteLine("[" & sheet.Name & "]")
        Dim used = sheet.UsedRange
        ' The used range can start below or right of A1, so the loops run from its own first row
        ' and column.
        For row = used.Row To used.Row + used.Rows.Count - 1
            For column = used.Column To used.Column + used.Columns.Count - 1
                Dim cell As Range = sheet.Cells(row, column)
                If cell.ToString() = "" Then Continue For
                ' Absolute addresses lose their dollar signs, e.g. "$B$2" prints as "B2".
                Console.Write(cell.Address.Replace("$", "") & vbTab & cell.ToString())
                ' Only the first hyperlink of a cell is shown.
                If cell.Hyperlinks.Count > 0 Then Console.Write(vbTab & "-> " & cell.Hyperlinks(1).Address & " " & cell.Hyperlinks(1).SubAddress)
                Console.WriteLine()
            Next
        Next
    End Sub

End Module
