Imports Microsoft.Office.Interop.Excel
Imports Xunit

Public Class SearchTests

    <Fact>
    Public Sub SearchWritesEachHitWithLinksKeyTextAndSourceRow()
        Dim folder = NewFolder()
        WriteBook(IO.Path.Combine(folder, "Book1.xlsx"), ("Sheet1", False, {"id|name|note", "1|apple|red fruit", "2|a needle|in a haystack"}))
        IO.File.WriteAllText(IO.Path.Combine(folder, "notes.txt"), "needle")
        Using dialogs As New Dialogs()
            Dim result = RunSearch(folder, {"needle"}, dialogs)
            Assert.Empty(dialogs.Texts)
            Dim file = folder & "\Book1.xlsx"
            Assert.Equal("☆", RowText(result, 2).Split("|"c)(0))
            Assert.Equal(file, result.Range("A2").Hyperlinks(1).Address)
            Assert.StartsWith("Book1.xlsxファイルの更新時間:", RowText(result, 2).Split("|"c)(1))
            Assert.Equal(36, result.Range("C2").Interior.ColorIndex)
            Assert.Equal("|Book1.xlsx|Sheet1<第3行>|needle|needle|2|a needle|in a haystack", RowText(result, 3))
            Assert.Equal({file, "'Sheet1'!$B$3"}, {result.Range("B3").Hyperlinks(1).Address, result.Range("B3").Hyperlinks(1).SubAddress})
            Assert.Equal({file, "'Sheet1'!$B$3"}, {result.Range("C3").Hyperlinks(1).Address, result.Range("C3").Hyperlinks(1).SubAddress})
            Assert.Equal(27, result.Range("G3").Interior.ColorIndex)
            Assert.Equal(255, result.Range("G3").Characters(3, 6).Font.Color)
            Assert.Equal(0, result.Range("G3").Characters(1, 1).Font.Color)
            Assert.Equal("", RowText(result, 4))
        End Using
    End Sub

End Class
