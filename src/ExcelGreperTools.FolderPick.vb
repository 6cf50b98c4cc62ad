Imports System.Management

Partial Public Class ExcelGreperTools

    ''' <summary>
    ''' Set from the Application that each start (selectExcute, G_MFolderl, hyperLinksSet) is given.
    ''' </summary>
    Private appExcel As Microsoft.Office.Interop.Excel.Application

    '正規表現オブジェクトの取得
    Private Function getRegularExpressObject(ByVal str As Object) As Object

        '正規表現オブジェクトの生成
        getRegularExpressObject = CreateObject("VBScript.RegExp")

        '正規表現
        getRegularExpressObject.Pattern = str

        'モード
        '一致するすべてのパターンを検索します
        getRegularExpressObject.Global = True

    End Function

    '検索対象フォルダ取得処理
    Public Sub G_MFolderl(app As Microsoft.Office.Interop.Excel.Application)
        Dim FLd As String

        appExcel = app
        FLd = GetFolderPath("検索対象フォルダを選択してください。", False)
        ' Cells(8, 3) is cell C8 of the active sheet; whatever GetFolderPath returns is written
        ' there as is.
        appExcel.ActiveSheet.Cells(8, 3).Value = FLd

    End Sub

End Class
