Option Compare Text

Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Management
Imports Microsoft.VisualBasic
Imports Microsoft.Win32

Partial Public Class ExcelGreperTools


    ''' <summary>
    ''' Checks the product licence before running a search. A key stored under HKCU
    ''' Software\ExcelGreper is tested at once; otherwise the user is prompted for a licence file. A
    ''' newly registered file is saved, the workbook is set up and the method returns without
    ''' searching. Only a stored key that passes reaches LicenseChecked. From there the method reads
    ''' the search criteria from the 検索条件 sheet into shared fields, then calls g_getpath,
    ''' g_getproject, sheetInit and editexcute in that order.
    ''' </summary>
    Public Sub selectExcute(app As Microsoft.Office.Interop.Excel.Application)
        Dim i As Long
        Dim chk As Integer
        Dim cnt As Long
        Dim kmk As Long
        Dim strKomoku As String
        Dim macaddress As String = ""
        Dim strDelimiter As String = "/"
        Dim licenseStr As String = ""

        ' These shared fields are set before anything else so the helper methods called later see
        ' the application, message and initialisation switches for this run.
        appExcel = app
        MSGBOX_Flg = True
        Init_Flg = True
        G_PassWord = "1"

        workbook = app.ActiveWorkbook
        Dim sheetSearchProduct As Microsoft.Office.Interop.Excel.Worksheet = workbook.Worksheets("検索条件")

        'パスワードの解除
        workbook.Unprotect("password")

        workbook.Worksheets("雛形").Visible = False
        workbook.Worksheets("置換条件").Visible = False
        workbook.Worksheets("比較条件").Visible = False

        workbook.Protect("password")

        'ネットワークカードのMACアドレスを取得
        Dim searcher As New ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapterConfiguration WHERE MACAddress is not null")
        Dim instances As ManagementObjectCollection = searcher.Get
        ' Every IP-enabled adapter overwrites macaddress, so when several qualify, the last one
        ' returned by WMI is the one compared against the licence.
        For Each wObject As ManagementObject In instances
            If CBool(wObject("IPEnabled")) = True Then
                macaddress = wObject("MacAddress")
            End If
        Next

        Dim registrykey As Microsoft.Win32.RegistryKey
        Dim vContents() As String
        ' Opened writable so the same handle can store a new key later; it is Nothing when the
        ' subkey has never been created.
        registrykey = Registry.CurrentUser.OpenSubKey("Software\ExcelGreper", True)


        Dim result As MsgBoxResult
        ' There are three cases: no subkey, subkey without a LicenseKey value, and a stored value.
        ' Only the third checks the key; the first two offer registration or quit.
        If registrykey Is Nothing Then
            result = MsgBox("プロダクトキーの登録を実施しますか", MsgBoxStyle.YesNo, "提示")
            If result = MsgBoxResult.Yes Then
                GoTo LiscenceWithDat
            Else
                Return
            End If
        ElseIf DirectCast(registrykey.GetValue("LicenseKey"), String) Is Nothing Then
            result = MsgBox("プロダクトキーの登録を実施しますか", MsgBoxStyle.YesNo, "提示")
            If result = MsgBoxResult.Yes Then
                GoTo LiscenceWithDat
            Else
                Return
            End If
        Else
            Dim str As String = ""
            ' A value that cannot be decrypted becomes "", and Split turns that into a
            ' single-element array, so licenseKeyFormatCheck rejects it on the length test.
            str = DecryptTripleDES(DirectCast(registrykey.GetValue("LicenseKey"), String))
            vContents = Split(str, strDelimiter)
            If Not licenseKeyFormatCheck(vContents) Then
                result = MsgBox("プロダクトキーが無効のため、登録が失敗しました。" + vbLf + "再試行しますか", MsgBoxStyle.OkCancel, "提示")
                If result = MsgBoxResult.Ok Then
                    GoTo LiscenceWithDat
                Else
                    Return
                End If
            Else
                ' Field 1 is the version. Version "0" skips the period and MAC checks and goes
                ' straight to LicenseChecked.
                versionType = vContents(1)
                If versionType = "1" Or versionType = "2" Or versionType = "3" Then

                    ' Both dates are fixed-width yyyyMMdd digit strings, so string order matches
                    ' date order. The key fails if today is before field 2 or after field 3, and
                    ' both end dates are inclusive.
                    If vContents(2).CompareTo(DateTime.Now.ToString("yyyyMMdd")) > 0 Or vContents(3).CompareTo(DateTime.Now.ToString("yyyyMMdd")) < 0 Then
                        result = MsgBox("このライセンスの有効期限が切れてしまいました。" & vbLf & "プロダクトキーの登録を再実施しますか" & vbLf & "※ご案内のメールよりライセンスキーをご購入いただけます。", MsgBoxStyle.OkCancel, "提示")
                        If result = MsgBoxResult.Ok Then
                            GoTo LiscenceWithDat
                        Else
                            Return
                        End If
                    End If

                    If macaddress = "" Then
                        MsgBox("ネットワークカードがありません、起動できません。", MsgBoxStyle.OkOnly, "提示")
                    ElseIf (macaddress.Replace(":", "") <> vContents(5).Replace("-", "")) Then
                        result = MsgBox("プロダクトキーが無効のため、登録が失敗しました。" + vbLf + "再試行しますか", MsgBoxStyle.OkCancel, "提示")
                        If result = MsgBoxResult.Ok Then
                            GoTo LiscenceWithDat
                        Else
                            Return
                        End If
                    End If
                End If
                GoTo LicenseChecked
            End If
        End If

LiscenceWithDat:
        ' The loop re-prompts on Continue While and leaves only through Exit While or Return. The
        ' GoTo at the label also restarts it. On exit, licenseStr still holds the encrypted file
        ' text, which is what gets stored in the registry.
        While True
            selectLicenseFileFullPath = getonefilepath("プロダクトキー(ExcelGreper_LicenseKey.dat)を選択してください。", "c:/")

            selectLicenseFileName = GetFileName(selectLicenseFileFullPath)

            ' Under Option Compare Text this pattern ignores case. It accepts any suffix between
            ' LicenseKey and .dat, for example ExcelGreper_LicenseKey_2.dat.
            If selectLicenseFileName Like "ExcelGreper_LicenseKey*.dat" Then

                Dim enc As Encoding = Encoding.GetEncoding("shift_jis")
                ' The file body is expected to be Base64 text, which is plain ASCII, so reading it
                ' as Shift_JIS leaves valid content unchanged.
                licenseStr = System.IO.File.ReadAllText(selectLicenseFileFullPath, enc)
                Dim str As String = ""
                str = DecryptTripleDES(licenseStr)
                vContents = Split(str, strDelimiter)

                If Not licenseKeyFormatCheck(vContents) Then
                    result = MsgBox("プロダクトキーが無効のため、登録が失敗しました。" + vbLf + "再試行しますか", MsgBoxStyle.OkCancel, "提示")
                    If result = MsgBoxResult.Ok Then
                        GoTo LiscenceWithDat
                    Else
                        Return
                    End If
                Else
                    versionType = vContents(1)
                    If versionType = "1" Or versionType = "2" Or versionType = "3" Then

                        If vContents(2).CompareTo(DateTime.Now.ToString("yyyyMMdd")) > 0 Or vContents(3).CompareTo(DateTime.Now.ToString("yyyyMMdd")) < 0 Then
                            result = MsgBox("このライセンスの有効期限が切れてしまいました。" + vbLf + "プロダクトキーの登録を再実施しますか" + vbLf + "※ご案内のメールよりライセンスキーをご購入いただけます。", MsgBoxStyle.OkCancel, "提示")
                            If result = MsgBoxResult.Ok Then
                                Continue While
                            Else
                                Return
                            End If
                        End If
                    End If
                    ' This MAC test does not check for an empty macaddress. On a machine with no
                    ' IP-enabled adapter, a version 1 to 3 file cannot match and the user is asked
                    ' to retry.
                    If (versionType = "1" Or versionType = "2" Or versionType = "3") And macaddress.Replace(":", "") <> vContents(5).Replace("-", "") Then
                        result = MsgBox("プロダクトキーが無効のため、登録が失敗しました。" + vbLf + "再試行しますか", MsgBoxStyle.OkCancel, "提示")
                        If result = MsgBoxResult.Ok Then
                            Continue While
                        Else
                            Return
                        End If
                    End If
                    Exit While

                End If

            Else
                result = MsgBox("プロダクトキーが無効のため、登録が失敗しました。" + vbLf + "再試行しますか", MsgBoxStyle.OkCancel, "提示")
                If result = MsgBoxResult.Ok Then
                    Continue While
                Else
                    Return
                End If
            End If
        End While

        ' When the subkey already existed it was opened writable above; otherwise it is created
        ' here before the value is written.
        If registrykey Is Nothing Then
            registrykey = Registry.CurrentUser.CreateSubKey("Software\ExcelGreper")
        End If

        registrykey.SetValue("LicenseKey", licenseStr)
        registrykey.Close()

        ' The sheet is set up according to the new version. Unlike LicenseChecked, rows 42 to 2021
        ' stay hidden for every version. Version "3" matches none of these blocks, so the sheet is
        ' left as it is.
        If versionType = "0" Then
            sheetSearchProduct.Unprotect("password")
            ' The toggle caption is reset before the button is hidden, so a pressed state does not
            ' show an expanded label.
            If sheetSearchProduct.ToggleButton.Value = True Then
                sheetSearchProduct.ToggleButton.Caption = "+"
            End If

            sheetSearchProduct.togglebutton.visible = False
            sheetSearchProduct.Cells(2, 3).value = "Excel一括検索"
            sheetSearchProduct.Range("E42:R1021").Interior.ColorIndex = ofn_shoehelp
            sheetSearchProduct.Rows("42:2021").EntireRow.Hidden = True
            sheetSearchProduct.Protect(Password:="password", DrawingObjects:=True, Contents:=True, Scenarios:=True, AllowFormattingRows:=True)
        End If
        If versionType = "1" Then
            sheetSearchProduct.togglebutton.visible = True
            sheetSearchProduct.Unprotect("password")
            sheetSearchProduct.Cells(2, 3).value = "Excel一括検索(正規版)"
            sheetSearchProduct.Range("E42:R1021").Interior.ColorIndex = 35
            sheetSearchProduct.Rows("42:2021").EntireRow.Hidden = True
            sheetSearchProduct.Protect(Password:="password", DrawingObjects:=True, Contents:=True, Scenarios:=True, AllowFormattingRows:=True)
        End If
        If versionType = "2" Then
            sheetSearchProduct.togglebutton.visible = True
            sheetSearchProduct.Unprotect("password")
            sheetSearchProduct.Cells(2, 3).value = "Excel一括検索(SE版)"
            sheetSearchProduct.Range("E42:R1021").Interior.ColorIndex = 35
            sheetSearchProduct.Rows("42:2021").EntireRow.Hidden = True
            sheetSearchProduct.Protect(Password:="password", DrawingObjects:=True, Contents:=True, Scenarios:=True, AllowFormattingRows:=True)
        End If

        ' Saving keeps the version-specific layout. Registration ends here, so the user must start
        ' the search again to run it against the stored key.
        workbook.Save()

        ' Both branches return, so a search never runs straight after registration.
        result = MsgBox("プロダクトキー登録が完了しました。", MsgBoxStyle.OkOnly, "提示")
        If result = MsgBoxResult.Ok Then
            Return
        Else
            Return
        End If

LicenseChecked:
        ' Each block unprotects the sheet before editing and protects it again with
        ' AllowFormattingRows. For versions 1 and 2 the extra keyword rows are shown here; for
        ' version 0 they are hidden.
        If versionType = "0" Then
            sheetSearchProduct.Unprotect("password")
            If sheetSearchProduct.ToggleButton.Value = True Then
                sheetSearchProduct.ToggleButton.Caption = "+"
            End If

            sheetSearchProduct.togglebutton.visible = False
            sheetSearchProduct.Cells(2, 3).value = "Excel一括検索"
            sheetSearchProduct.Range("E42:R1021").Interior.ColorIndex = ofn_shoehelp
            sheetSearchProduct.Rows("42:2021").EntireRow.Hidden = True
            sheetSearchProduct.Protect(Password:="password", DrawingObjects:=True, Contents:=True, Scenarios:=True, AllowFormattingRows:=True)
        End If
        If versionType = "1" Then
            sheetSearchProduct.togglebutton.visible = True
            sheetSearchProduct.Unprotect("password")
            sheetSearchProduct.Cells(2, 3).value = "Excel一括検索(正規版)"
            sheetSearchProduct.Range("E42:R1021").Interior.ColorIndex = 35
            sheetSearchProduct.Rows("42:2021").EntireRow.Hidden = False
            sheetSearchProduct.Protect(Password:="password", DrawingObjects:=True, Contents:=True, Scenarios:=True, AllowFormattingRows:=True)
        End If
        If versionType = "2" Then
            sheetSearchProduct.togglebutton.visible = True
            sheetSearchProduct.Unprotect("password")
            sheetSearchProduct.Cells(2, 3).value = "Excel一括検索(SE版)"
            sheetSearchProduct.Range("E42:R1021").Interior.ColorIndex = 35
            sheetSearchProduct.Rows("42:2021").EntireRow.Hidden = False
            sheetSearchProduct.Protect(Password:="password", DrawingObjects:=True, Contents:=True, Scenarios:=True, AllowFormattingRows:=True)
        End If

        If versionType = "0" Then
            ' For the version-0 edition, the regular-expression option is refused before any
            ' criteria are read.
            If sheetSearchProduct.regularExpressSearch.Value = True Then
                MsgBox("これは試用版であるので、「正規表現｣が選択できません。", MsgBoxStyle.OkOnly, "提示")
                Return
            End If
        End If

        '検索したシート名の初期化
        ResultSheetNum = 0
        ' The result sheet is cleared here and then either found by name or created by
        ' selectResultSheetMake, so ResultSheet is never Nothing after this block.
        ResultSheet = Nothing

        '検索したExcelブック名の取得
        ToolBookname = workbook.Name

        '検索したシート名の取得
        ToolSheetName = app.ActiveSheet.Name

        For Each xlSheet As Microsoft.Office.Interop.Excel.Worksheet In workbook.Worksheets
            If xlSheet.Name = "検索結果" Then
                ResultSheet = xlSheet
                Exit For
            End If
        Next
        If ResultSheet Is Nothing Then
            ResultSheet = selectResultSheetMake()
        End If

        ' 検索
        '==============================================================
        '検索対象フォルダパスはNULLの場合

        strpath = sheetSearchProduct.Cells(5, 10).Value

        ' An empty folder path stops the run and selects J5 so the user can fill it in.
        If strpath = "" Then
            If MSGBOX_Flg = True Then
                MsgBox("検索対象フォルダパスを入力してください。", MsgBoxStyle.OkOnly, "提示")
            End If

            sheetSearchProduct.Cells(5, 10).Select
            Exit Sub
        End If

        'G_SelectofFileName ファイル名 格納
        ReDim G_SelectofFileName(0)
        i = 0
        kmk = 15
        Do Until kmk > 19

            strKomoku = sheetSearchProduct.Cells(kmk, 5).Value

            If strKomoku <> "" Then

                i = i + 1
                ReDim Preserve G_SelectofFileName(i)
                G_SelectofFileName(i) = strKomoku & ".xls"
                i = i + 1
                ReDim Preserve G_SelectofFileName(i)
                G_SelectofFileName(i) = strKomoku & ".xlsx"
                i = i + 1
                ReDim Preserve G_SelectofFileName(i)
                G_SelectofFileName(i) = strKomoku & ".xlt"

            End If
            kmk = kmk + 1

        Loop

        ' A UBound of 0 means no names were entered, so the three wildcard patterns are used
        ' instead.
        If UBound(G_SelectofFileName) = 0 Then
            ReDim G_SelectofFileName(3)
            G_SelectofFileName(1) = "*.xls"
            G_SelectofFileName(2) = "*.xlt"
            G_SelectofFileName(3) = "*.xlsx"
        End If
        'シートIDが取得はNソールのばあい

        If comparetrim(sheetSearchProduct.Cells(15, 21).Value, "") = True Then
            ' ALLSheets is the marker value meaning the sheet ID in U15 was left blank.
            SheetNoWK = "ALLSheets"
        Else
            SheetNoWK = sheetSearchProduct.Cells(15, 21).Value
        End If
        '検索する行範囲の開始行を取得、null場合1に設定
        Gyou_From = sheetSearchProduct.Cells(18, 25).Value
        '検索する行範囲の終了行を取得、null場合65536に設定
        Gyou_To = sheetSearchProduct.Cells(19, 25).Value
        'もし｢開始行｣も、｢終了行｣も空白の場合
        If Gyou_From = Nothing And Gyou_To = Nothing Then
            Gyou_From = 1
            Gyou_To = 65536
        Else
            ' もし｢開始行｣が空白の場合 「１」を設定
            If Gyou_From = Nothing Then
                Gyou_From = 1
            End If
            'もし｢終了行｣が空白の場合 ｢開始行｣と同じ値を設定
            If Gyou_To = Nothing Then
                Gyou_To = Gyou_From
            End If
            '検索行範囲の｢開始行｣と｢終了行｣のチェック
            If Gyou_To < Gyou_From Then
                If MSGBOX_Flg = True Then
                    MsgBox("検索行範囲の｢開始行｣が｢終了行｣より大きい。", MsgBoxStyle.OkOnly, "提示")
                End If

                sheetSearchProduct.Cells(18, 25).Select
                Exit Sub
            End If
        End If

        'テキスト検索の該当チェック
        If sheetSearchProduct.cellSearch.Value = True Then
            TextSelectFlg = True
        Else
            TextSelectFlg = False
        End If
        'チャート検索の該当チェック
        ChartSelectFlg = False
        If ChartSelectFlg = False And TextSelectFlg = False Then
            If MSGBOX_Flg = True Then
                MsgBox("検索種類(セル検索/図形検索)を選択してください。", MsgBoxStyle.OkOnly, "提示")
            End If
            Exit Sub
        End If

        '正規表現の設定をチェック
        If sheetSearchProduct.regularExpressSearch.Value = True Then
            RegularExpressionFlg = True
        Else
            RegularExpressionFlg = False
        End If
        '大文字小文字区別の設定をチェック
        If sheetSearchProduct.upperLowerDivide.Value = True Then
            upperLowerFlg = True
        Else
            upperLowerFlg = False
        End If
        '全角半角区別の設定をチェック
        If sheetSearchProduct.wideNarrowDivide.Value = True Then
            wideNarrowFlg = True
        Else
            wideNarrowFlg = False
        End If
        ' 検索文字列を取得
        ReDim Key_Table(0)

        i = 0
        If versionType = "0" Then
            kmk = 23
            Do Until kmk > 41

                strKomoku = sheetSearchProduct.Cells(kmk, 5).Value

                If strKomoku <> "" Then

                    i = i + 1
                    ReDim Preserve Key_Table(i)
                    Key_Table(i) = strKomoku

                End If
                kmk = kmk + 1

            Loop
        Else
            kmk = 23
            Do Until kmk > 1022

                strKomoku = sheetSearchProduct.Cells(kmk, 5).Value

                If strKomoku <> "" Then

                    i = i + 1
                    ReDim Preserve Key_Table(i)
                    Key_Table(i) = strKomoku

                End If
                kmk = kmk + 1

            Loop
        End If

        '検索する項目数のチェック
        If UBound(Key_Table) = 0 And SheetNoWK = "ALLSheets" And Gyou_To = 65536 Then
            If MSGBOX_Flg = True Then
                chk = MsgBox("検索条件を指定していない。" & vbLf &
                "続行すると、全ての内容を出力します。" & vbLf &
                "続行しますか？", vbYesNo, "提示")
                If chk = vbNo Then
                    Exit Sub
                End If
            End If
        End If
        '検索する項目数のチェック
        If UBound(Key_Table) = 0 Then
            FlgNotsearch = True
        Else
            FlgNotsearch = False
        End If
        ' RegKey_table is filled from index 1 in the same order as the non-empty keywords. The
        ' empty index 0 of Key_Table is skipped by the <> "" test.
        If RegularExpressionFlg = True Then
            ReDim RegKey_table(0)
            For i = 0 To UBound(Key_Table)
                '配列に追加
                If Key_Table(i) <> "" Then
                    cnt = UBound(RegKey_table) + 1
                    ReDim Preserve RegKey_table(cnt)
                    RegKey_table(cnt) = getRegularExpressObject(Key_Table(i))
                End If
            Next
        End If
        'サブフォルダ検索の設定をチェック
        If sheetSearchProduct.subFolderSearch.Value = True Then
            SubFolderSearchFlg = True
        Else
            SubFolderSearchFlg = False
        End If

        '検索対象フォルダ配下のテキスト位置あるか
        If g_getpath(strpath) = False Then
            Exit Sub
        End If

        '検索対象フォルダ配下のtxtファイル リン　
        If g_getproject() = False Then
            Exit Sub
        End If


        ' 検索するファイルか確認
        If G_Projectcount = 0 Then
            If MSGBOX_Flg = True Then
                MsgBox("指定した条件を満たすEXCELファイルがありません。", vbOKOnly, "提示")
            End If
            Exit Sub
        End If

        If MSGBOX_Flg = True Then
            chk = MsgBox(G_Projectcount & "Excelファイルが見つかりました，続行しますか？", vbYesNo, "提示")
            If chk = vbNo Then
                Exit Sub
            End If
        End If
        ' Init_Flg is set to True at the start of this method, so sheetInit runs before every
        ' search that gets this far.
        If Init_Flg = True Then
            sheetInit()
        End If
        editexcute()
        app.ScreenUpdating = True
        ' Setting StatusBar to False hands the status bar back to Excel's own messages.
        app.StatusBar = False
        appExcel = Nothing
        If MSGBOX_Flg = True Then
            MsgBox("検索が正常に終了しました。", vbOKOnly, "提示")
        End If
    End Sub

    'プロダクトキーの復号(復号できない場合は空文字)
    Private Function DecryptTripleDES(ByVal str As String) As String
        ' The stored key is Base64 decoded, Triple DES decrypted with the fixed key and IV, and
        ' read as UTF-8 text. Any failure, such as bad Base64, wrong padding or an invalid key
        ' size, is caught and returns "".
        Try
            Using des As New TripleDESCryptoServiceProvider()
                des.Key = Encoding.ASCII.GetBytes("ExcelGreper/TripleDES/24")
                des.IV = Encoding.ASCII.GetBytes("Greper08")
                Dim source As Byte() = Convert.FromBase64String(str)
                Return Encoding.UTF8.GetString(des.CreateDecryptor().TransformFinalBlock(source, 0, source.Length))
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    'プロダクトキーの書式チェック:(1)版 0～3、(2)(3)有効期間 yyyyMMdd、(5)MACアドレス
    Private Function licenseKeyFormatCheck(ByVal vContents() As String) As Boolean
        Dim day As Date
        ' OrElse keeps vContents(1) from being read when there are fewer than six fields. Field 1
        ' must be a single character from 0 to 3.
        If UBound(vContents) < 5 OrElse Not vContents(1) Like "[0-3]" Then
            Return False
        End If
        ' Both period fields must be real calendar dates in exact yyyyMMdd form, so eight digits
        ' such as 20241399 fail. Fields 0 and 4 are never checked.
        For Each strDay As String In {vContents(2), vContents(3)}
            If Not Date.TryParseExact(strDay, "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, day) Then
                Return False
            End If
        Next
        ' Field 5 must be six two-digit hex pairs joined by hyphens, in either case, for example
        ' 00-1a-2B-3C-4D-5E. A colon-separated value fails.
        Return RegularExpressions.Regex.IsMatch(vContents(5), "^[0-9A-F]{2}(-[0-9A-F]{2}){5}$", RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    'パスのファイル名部分
    Private Function GetFileName(ByVal strPath As String) As String
        ' Both separators count, because "/" is replaced only in the search text. For
        ' c:/keys/ExcelGreper_LicenseKey.dat the last separator is at position 8, so the result is
        ' ExcelGreper_LicenseKey.dat. A path with no separator is returned whole, since InStrRev
        ' gives 0.
        Return Mid(strPath, InStrRev(strPath.Replace("/", "\"), "\") + 1)
    End Function

End Class
