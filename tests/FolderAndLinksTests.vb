Imports Microsoft.Office.Interop.Excel
Imports Xunit

Public Class FolderAndLinksTests

    <Fact>
    Public Sub FolderPickWritesTheChosenFolderIntoC8()
        Dim chosen = NewFolder()
        Dim app = OpenToolBook()
        ' Dialogs answers the folder browser by selecting the node tagged with the chosen path and
        ' clicking OK. G_MFolderl should then put that path into C8 of the active sheet, which
        ' OpenToolBook made 検索条件.
        Using New Dialogs(chosen & "|OK")
            Call New ExcelGreperTools().G_MFolderl(app)
        End Using
        Assert.Equal(chosen, CType(app.ActiveSheet, Worksheet).Range("C8").Value)
    End Sub

    <Fact>
    Public Sub LinkRewriteReplacesTheTextInAddressesAndKeepsSubaddresses()
        Dim folder = NewFolder()
        WriteBook(IO.Path.Combine(folder, "Book1.xlsx"), ("Sheet1", False, {"needle"}))
        Dim app = OpenToolBook()
        Dim result = RunSearch(folder, {"needle"}, app:=app)
        Dim extract = CType(app.Worksheets("抽出"), Worksheet)
        ' F47 holds the text to look for in link addresses, and F51 holds its replacement. With
        ' F47 set to the temp folder, "<folder>\Book1.xlsx" becomes "/moved\Book1.xlsx".
        extract.Range("F47").Value = folder
        extract.Range("F51").Value = "/moved"
        Using dialogs As New Dialogs("OK")
            Call New ExcelGreperTools().hyperLinksSet(app)
            Assert.Equal({"ハイパーリンク設定済み"}, dialogs.Texts)
        End Using
        Assert.Equal("/moved\Book1.xlsx", result.Range("A2").Hyperlinks(1).Address)
        Assert.Equal({"/moved\Book1.xlsx", "'Sheet1'!$A$1"}, {result.Range("B3").Hyperlinks(1).Address, result.Range("B3").Hyperlinks(1).SubAddress})
        Assert.Equal("Book1.xlsx", result.Range("B3").Value)
        ' C3's link still holds the original folder, so the asserts show the rewrite only in A2's
        ' and B3's links.
        Assert.Equal(folder & "\Book1.xlsx", result.Range("C3").Hyperlinks(1).Address)

        ' With every result row below the title deleted, no link is left to rewrite, and
        ' hyperLinksSet reports the not-found message.
        result.Rows("2:65536").Delete()
        Using dialogs As New Dialogs("OK")
            Call New ExcelGreperTools().hyperLinksSet(app)
            Assert.Equal({"見つかりません。"}, dialogs.Texts)
        End Using
    End Sub

End Class
