Imports Microsoft.Office.Interop.Excel
Imports Xunit

Public Class SearchTests

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own empty folder.
    ''' </summary>
    Private ReadOnly Folder As String = NewFolder()

    Private Function BookPath(name As String) As String
        Return IO.Path.Combine(Folder, name)
    End Function

    <Fact>
    Public Sub SearchWritesEachHitWithLinksKeyTextAndSourceRow()
        WriteBook(BookPath("Book1.xlsx"), ("Sheet1", False, {"id|name|note", "1|apple|red fruit", "2|a needle|in a haystack"}))
        ' notes.txt matches none of the patterns "*.xls", "*.xlt" and "*.xlsx", so only Book1 gets
        ' rows. Row 4 stays empty.
        IO.File.WriteAllText(BookPath("notes.txt"), "needle")
        Dim result = RunSearch(Folder, {"needle"})
        Dim file = Folder & "\Book1.xlsx"
        ' Row 2 is the book's header: ☆ in A with a link to the file, and in B the file name
        ' followed by its update time.
        Assert.Equal("☆", RowText(result, 2).Split("|"c)(0))
        Assert.Equal(file, result.Range("A2").Hyperlinks(1).Address)
        Assert.StartsWith("Book1.xlsxファイルの更新時間:", RowText(result, 2).Split("|"c)(1))
        Assert.Equal(36, result.Range("C2").Interior.ColorIndex)
        ' A hit row holds nothing in A, the file name in B, "sheet<第n行>" in C, the key in D and
        ' the text found in E. The source row's cells follow from F, so source cell B3 lands in
        ' G3.
        Assert.Equal("|Book1.xlsx|Sheet1<第3行>|needle|needle|2|a needle|in a haystack", RowText(result, 3))
        Assert.Equal({file, "'Sheet1'!$B$3"}, {result.Range("B3").Hyperlinks(1).Address, result.Range("B3").Hyperlinks(1).SubAddress})
        Assert.Equal({file, "'Sheet1'!$B$3"}, {result.Range("C3").Hyperlinks(1).Address, result.Range("C3").Hyperlinks(1).SubAddress})
        ' The found cell, copied with its formats: coloured, with the found characters red.
        Assert.Equal(27, result.Range("G3").Interior.ColorIndex)
        ' In "a needle", characters 3 to 8 are the match and are red (255), while the "a" keeps
        ' colour 0.
        Assert.Equal(255, result.Range("G3").Characters(3, 6).Font.Color)
        Assert.Equal(0, result.Range("G3").Characters(1, 1).Font.Color)
        Assert.Equal("", RowText(result, 4))
    End Sub

    <Fact>
    Public Sub RegularExpressionGivesOneLinePerMatch()
        WriteBook(BookPath("Book1.xlsx"), ("Sheet1", False, {"x needle7 and neeedle9", "needle"}))
        Dim result = RunSearch(Folder, {"ne+dle\d"}, Sub(tools) SetField(tools, "RegularExpressionFlg", True))
        ' Row 1 matches twice, giving one hit row per match. Row 2's "needle" has no digit after
        ' it, so it gives none.
        Assert.Equal({"Sheet1<第1行>|ne+dle\d|needle7", "Sheet1<第1行>|ne+dle\d|neeedle9"}, Hits(result))
        ' In F3, "x needle7 and neeedle9", position 15 starts the second match and is red, while
        ' position 10 is a space and is not. So the first hit's copy colours the other match as
        ' well.
        Assert.Equal(255, result.Range("F3").Characters(15, 1).Font.Color)
        Assert.Equal(0, result.Range("F3").Characters(10, 1).Font.Color)
    End Sub

    <Fact>
    Public Sub CaseAndWidthAreFoldedUnlessTheirOptionIsSet()
        WriteBook(BookPath("Book1.xlsx"), ("Sheet1", False, {"NEEDLE", "ｎｅｅｄｌｅ", "needle"}))
        ' By default "needle" also finds the upper-case and the full-width text.
        Assert.Equal({"Sheet1<第1行>|needle|NEEDLE", "Sheet1<第2行>|needle|ｎｅｅｄｌｅ", "Sheet1<第3行>|needle|needle"}, Hits(RunSearch(Folder, {"needle"})))
        ' upperLowerFlg drops the upper-case row, and wideNarrowFlg drops the full-width one.
        Assert.Equal({"Sheet1<第2行>|needle|ｎｅｅｄｌｅ", "Sheet1<第3行>|needle|needle"},
                     Hits(RunSearch(Folder, {"needle"}, Sub(tools) SetField(tools, "upperLowerFlg", True))))
        Assert.Equal({"Sheet1<第1行>|needle|NEEDLE", "Sheet1<第3行>|needle|needle"},
                     Hits(RunSearch(Folder, {"needle"}, Sub(tools) SetField(tools, "wideNarrowFlg", True))))
    End Sub

    <Fact>
    Public Sub WithNoKeysEveryRowIsCopied()
        WriteBook(BookPath("Book1.xlsx"), ("Sheet1", False, {"a|b", "c", "d|e"}))
        ' With no keys, FlgNotsearch is true and every row is copied, with D and E left empty.
        Dim result = RunSearch(Folder, {})
        Assert.Equal({"|Book1.xlsx|Sheet1<第1行>|||a|b", "|Book1.xlsx|Sheet1<第2行>|||c", "|Book1.xlsx|Sheet1<第3行>|||d|e"},
                     {RowText(result, 3), RowText(result, 4), RowText(result, 5)})
        ' C4 links to column A of source row 2, the row copied into result row 4.
        Assert.Equal("'Sheet1'!$A$2", result.Range("C4").Hyperlinks(1).SubAddress)
    End Sub

    <Fact>
    Public Sub OnlyTheRowsInRangeAreSearched()
        WriteBook(BookPath("Book1.xlsx"), ("Sheet1", False, {"needle", "needle", "needle"}))
        WriteBook(BookPath("Book2.xlsx"), ("Sheet1", False, {"", "", "", "needle"}))
        ' rows builds an option that sets the range fields as Long, the same type RunSearch gives
        ' them.
        Dim rows = Function(first As Long, last As Long) New Action(Of ExcelGreperTools)(Sub(tools)
                                                                                             SetField(tools, "Gyou_From", first)
                                                                                             SetField(tools, "Gyou_To", last)
                                                                                         End Sub)
        Assert.Equal({"Sheet1<第2行>|needle|needle"}, Hits(RunSearch(Folder, {"needle"}, rows(2, 2))))
        ' Rows 5 to 9 lie past the data of both books, so there are no hits.
        Assert.Empty(Hits(RunSearch(Folder, {"needle"}, rows(5, 9))))
        ' Rows 1 to 2 lie above Book2's used rows: it gives nothing, with keys or without, and no error.
        Assert.Equal({"Sheet1<第1行>|needle|needle", "Sheet1<第2行>|needle|needle"}, Hits(RunSearch(Folder, {"needle"}, rows(1, 2))))
        Dim copied = RunSearch(Folder, {}, rows(1, 2))
        ' Result rows 3 and 4 hold Book1's rows 1 and 2. Row 5 is Book2's ☆ header, and row 6 is
        ' empty because Book2 has no rows in range.
        Assert.Equal({"|Book1.xlsx|Sheet1<第2行>|||needle", "☆", ""}, {RowText(copied, 4), RowText(copied, 5).Split("|"c)(0), RowText(copied, 6)})
    End Sub

    <Fact>
    Public Sub SheetIsChosenByNumberOrNamePatternAndHiddenSheetsAreLeftOut()
        WriteBook(BookPath("Book1.xlsx"), ("Alpha", False, {"needle"}), ("Secret", True, {"needle"}), ("Beta", False, {"needle"}), ("Gamma", False, {"needle"}))
        ' The hidden sheet Secret is left out.
        Assert.Equal({"Alpha<第1行>|needle|needle", "Beta<第1行>|needle|needle", "Gamma<第1行>|needle|needle"}, Hits(RunSearch(Folder, {"needle"})))
        ' "2" gives Beta, not Secret, although Secret is the book's second sheet.
        Assert.Equal({"Beta<第1行>|needle|needle"}, Hits(RunSearch(Folder, {"needle"}, Sub(tools) SetField(tools, "SheetNoWK", "2"))))
        ' "g*" picks Gamma even though the pattern is lower-case.
        Assert.Equal({"Gamma<第1行>|needle|needle"}, Hits(RunSearch(Folder, {"needle"}, Sub(tools) SetField(tools, "SheetNoWK", "g*"))))
    End Sub

    <Fact>
    Public Sub SubfoldersAndFileNamesChooseTheBooks()
        IO.Directory.CreateDirectory(BookPath("sub"))
        For Each name In {"Book1.xlsx", "Other.xlt", "sub/Book2.xls"}
            WriteBook(BookPath(name), ("Sheet1", False, {"needle"}))
        Next
        ' books reads each ☆ header row's B text and keeps what comes before "フ", which is the
        ' file name.
        Dim books = Function(result As Worksheet) Enumerable.Range(2, 10).Select(Function(r) RowText(result, r)).
            Where(Function(text) text.StartsWith("☆")).Select(Function(text) text.Split("|"c)(1).Split("フ"c)(0)).ToArray()
        ' Without SubFolderSearchFlg, sub/Book2.xls is not searched. The top-level books come in
        ' name order.
        Assert.Equal({"Book1.xlsx", "Other.xlt"}, books(RunSearch(Folder, {"needle"})))
        Assert.Equal({"Book1.xlsx", "Other.xlt", "Book2.xls"}, books(RunSearch(Folder, {"needle"}, Sub(tools) SetField(tools, "SubFolderSearchFlg", True))))
        Assert.Equal({"Book2.xls"}, books(RunSearch(Folder, {"needle"}, Sub(tools)
                                                                        SetField(tools, "SubFolderSearchFlg", True)
                                                                        ' Lower-case patterns still pick Book2.xls, so file
                                                                        ' names are matched without regard to case.
                                                                        SetField(tools, "G_SelectofFileName", {"", "book2.xls", "book2.xlsx", "book2.xlt"})
                                                                    End Sub)))
        Dim missing As New ExcelGreperTools()
        SetField(missing, "MSGBOX_Flg", True)
        ' A folder that does not exist makes g_getpath return False, and g_getproject then has
        ' nothing to work on and returns False too.
        Assert.False(CBool(CallPrivate(missing, "g_getpath", BookPath("missing"))))
        Assert.False(CBool(CallPrivate(missing, "g_getproject")))
    End Sub

    <Fact>
    Public Sub LockedBookIsSkippedWithTheDefaultAnswerAndSearchedWithItsPassword()
        ' locked.xls is copied from the test's working directory into the search folder.
        IO.File.Copy("locked.xls", BookPath("locked.xls"))
        WriteBook(BookPath("Plain.xlsx"), ("Sheet1", False, {"needle"}))
        Using dialogs As New Dialogs("OK")
            Dim result = RunSearch(Folder, {"needle"}, dialogs:=dialogs)
            ' Answering OK with no password marks the book's header row with the password note,
            ' and the search goes on to Plain.xlsx. Only that one dialog opens.
            Assert.Contains("※このファイルのパスワードが不正のため、検索が中止しました。", RowText(result, 2))
            Assert.Equal({"Sheet1<第1行>|needle|needle"}, Hits(result))
            Assert.Single(dialogs.Texts)
        End Using
        Using dialogs As New Dialogs("pw|OK")
            ' With the right password, locked.xls is searched and its hit (source row 2) comes
            ' first, since "locked" sorts before "Plain".
            Assert.Equal({"Sheet1<第2行>|needle|needle", "Sheet1<第1行>|needle|needle"}, Hits(RunSearch(Folder, {"needle"}, dialogs:=dialogs)))
        End Using
    End Sub

    <Fact>
    Public Sub EmptyOrWrongPasswordStopsTheSearch()
        IO.File.Copy("locked.xls", BookPath("locked.xls"))
        WriteBook(BookPath("Plain.xlsx"), ("Sheet1", False, {"needle"}))
        ' Cancel on the password prompt stops the whole search, so even Plain.xlsx gives no hit.
        ' OK then closes the stop message.
        Using dialogs As New Dialogs("Cancel", "OK")
            Assert.Empty(Hits(RunSearch(Folder, {"needle"}, dialogs:=dialogs)))
            Assert.Equal("検索が中止しました。", dialogs.Texts.Last())
        End Using
        ' A wrong password also stops the search, with its own message.
        Using dialogs As New Dialogs("wrong|OK", "OK")
            Assert.Empty(Hits(RunSearch(Folder, {"needle"}, dialogs:=dialogs)))
            Assert.Equal("パスワードが不正のため、検索が中止しました。", dialogs.Texts.Last())
        End Using
    End Sub

End Class
