' Searches a list of workbooks for keys, either plain text or regular expressions, and writes each
' hit into ResultSheet. For each listed file it writes a shaded header row with a link and the
' file time. It then opens the book, retrying with a password if the open fails, picks one sheet
' or all sheets, and searches a row and column window of cells, shape text, or both. Cell hits are
' gathered per sheet into four parallel arrays and then written out as one result line per matched
' text, each with a copy of the source row. All edits to the source book are thrown away when it
' closes. Errors are routed by the daStepTag value.
Option Compare Text

Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices
Imports System.Text

Partial Public Class ExcelGreperTools

    ''' <summary>
    ''' Runs the whole search in one call. The project arrays, the key tables, the row window
    ''' Gyou_From and Gyou_To, and the mode flags must already be set. Because A1:E1 receives an
    ''' AutoFilter, row 1 of ResultSheet acts as the header.
    ''' </summary>
    Private Sub editexcute()

        ' CreateObject returns late-bound Windows Script Host objects, so their members are
        ' resolved only at run time. These objects, and the limits below, are stored in class
        ' fields rather than locals.
        daFsObject = CreateObject("Scripting.FileSystemObject")
        daNwObject = CreateObject("WScript.Network")
        daNwDrives = daNwObject.EnumNetworkDrives
        daPathLimitSize = 255
        daPathLimitLength = 255
        ' ReDim slArray(10) gives indexes 0 to 10, which is 11 slots, while slElementsize records
        ' that none are in use yet.
        ReDim slArray(10)
        slArraySize = 10
        slElementsize = 0
        slWithTrim = False

        ' daStepTag names the step in progress: a tagged failure is handled in EditHandler and
        ' resumes at the next line, and an untagged one ends the whole search, so each tag must be
        ' cleared once its step is done.
        On Error GoTo EditHandler
        Dim daSearchRange As Range
        Dim daResultRow As Long
        ' Four arrays move in step with one entry per result source row: the source sheet row, the
        ' column of the row's first hit, the matched texts and the keys that matched, with texts
        ' and keys each joined by line feeds. Index 0 is a placeholder.
        Dim daAddrHandle() As Integer
        Dim daColmHandle() As Integer
        Dim daSearchAreaR() As String
        Dim daColors()    As String
        Dim daPrjLoop As Long
        Dim daSearchCell 'Range
        Dim daIdx As Long
        Dim daSearchColm As Long
        Dim daSearchRow As Long
        Dim daSearchSheet As Range
        Dim daKey1 As Long
        Dim daBottomCell
        Dim daSheetCount As Long
        Dim daBooksNmArry() As String
        Dim daBooksMax As Long
        Dim daBooksFetch
        Dim daMatches
        Dim daMatch
        Dim daSearchData As Boolean
        Dim daShapes As Microsoft.Office.Interop.Excel.Shape
        Dim daShapeStr As Integer
        Dim daShtStartNo As Long
        Dim daShtNo As Long
        Dim daShapeM As String
        Dim daShapeText As String
        Dim daShapeName As String
        Dim daShapeLeftCell As String
        Dim daShapeVert As Long
        Dim daShapeHiz As Long
        ' Values tested by EditHandler are FileDateTime, Open, ReOpen and the two shape-step tags.
        ' Any other value, including the comment step's tag, takes the handler's final branch.
        Dim daStepTag As String
        Dim daDeleted As Boolean
        Dim wrtfiletime As String
        ' Set only by the handler when the first Open raises an error, and read right after that
        ' Open.
        Dim daPwFlg As Boolean
        Dim sourcelin As Range


        'チェック変数を初期化
        appExcel.ScreenUpdating = False
        ' Suppressing alerts keeps Close(False) and the clipboard pastes from stopping the run
        ' with prompts.
        appExcel.DisplayAlerts = False
        ' An empty tag means that any error from here sends the handler to its final branch, which
        ' ends the search.
        daStepTag = ""

        ' Row 65536 is the last row of an .xls grid, so the scan starts at the bottom of column C.
        daBottomCell = ResultSheet.Cells(65536, 3)

        ' This walks up column C from row 65536 to the last used row, and new results go below it.
        daResultRow = daBottomCell.End(XlDirection.xlUp).Row

        '前回結果をオートフィルタを解除する
        If ResultSheet.AutoFilterMode Then
            ' Any existing filter is removed first. AutoFilter(1) on A1:E1 then applies a fresh
            ' filter with no criteria, so rows hidden by an earlier filter show again.
            ResultSheet.AutoFilterMode = False
        End If
        ResultSheet.Range("A1:E1").AutoFilter(1)

        '水平,垂直方向のウィンドウを固定する。
        ResultSheet.Range("A2").Select()
        ' Freezing at A2 keeps row 1 in view and freezes no columns. The preceding Select only
        ' succeeds while ResultSheet is the active sheet.
        appExcel.ActiveWindow.FreezePanes = True       ' 分割の設定

        ' The loop starts at 1, so index 0 of G_ProjectName and G_Projectpath is not read.
        ' G_Projectcount is used only in the status text.
        For daPrjLoop = 1 To UBound(G_ProjectName)
            appExcel.StatusBar = "***EXCELファイルを検索中: " & daPrjLoop & "/" & G_Projectcount
            ' Each book's header row goes one row below the last row written so far.
            daResultRow = daResultRow + 1
            Dim strFilename As String
            strFilename = G_Projectpath(daPrjLoop) & G_ProjectName(daPrjLoop)

            '指定項目にハイパーリンクを設定する
            With ResultSheet
                ' Column A gets a link to the file itself, with a star as its display text.
                .Hyperlinks.Add(.Cells(daResultRow, 1), strFilename, , , "☆")
            End With


            '検索結果のテーブルに設定する
            Dim ArrayBook As String
            '問題対応地方開発ＳＧ－検索ツール項目変更Ｒｅｖ：3.0 start
            ArrayBook = G_ProjectName(daPrjLoop)
            '問題対応地方開発ＳＧ－検索ツール項目変更Ｒｅｖ：3.0 end

            With ResultSheet
                .Cells(daResultRow, 2) = ArrayBook
                With .Cells(daResultRow, 2)
                    .HorizontalAlignment = Microsoft.Office.Interop.Excel.Constants.xlGeneral
                    .VerticalAlignment = Microsoft.Office.Interop.Excel.Constants.xlBottom

                    .WrapText = False
                    .Orientation = 0
                    .AddIndent = False
                    .IndentLevel = 0
                    .ShrinkToFit = False
                    .ReadingOrder = Microsoft.Office.Interop.Excel.Constants.xlContext
                    .MergeCells = False
                End With
                ' If FileDateTime raises, for example for a missing file, the handler puts its
                ' fallback text in wrtfiletime. Resume Next then skips the failed assignment, so
                ' the fallback is kept, and the next line clears the tag.
                daStepTag = "FileDateTime"
                wrtfiletime = FileDateTime(strFilename)
                daStepTag = ""
                ' The header cell becomes the book name followed by the file's modification time.
                .Cells(daResultRow, 2).Value = .Cells(daResultRow, 2).Value & "ファイルの更新時間:" & wrtfiletime & ")"
                '文字色を設定する
                Dim daResultRowcol As String
                ' For daResultRow 7 this builds "7:7", so the whole header row is filled with
                ' palette colour 36.
                daResultRowcol = daResultRow & ":" & daResultRow
                With .Rows(daResultRowcol)
                    .Interior.ColorIndex = 36
                End With
            End With


            '検索結果出力ファイルをＯＰＥＮする
            daStepTag = "Open"

            ' daPwFlg is reset before each Open so that an earlier book's failure cannot trigger
            ' the password path. The third argument is ReadOnly: the first open is read-write and
            ' the retry is read-only.
            daPwFlg = False
            ' Under the Open tag, any failure, whatever its cause, sets daPwFlg in the handler and
            ' resumes at the If below.
            DocBook = appExcel.Workbooks.Open(getshortestpath(strFilename), , False, , G_PassWord)
            If daPwFlg Then
                daStepTag = "ReOpen"
                ' After usePassword returns, G_inputPassWord decides the outcome. The skip answer
                ' notes the problem in the header and goes to SearchEnd with no book open. An
                ' empty answer ends the whole search. Any other value becomes G_PassWord, so it is
                ' also tried first on every later book.
                usePassword(ArrayBook)
                If G_inputPassWord = "このファイルをスキップ" Then
                    ResultSheet.Cells(daResultRow, 2) = ResultSheet.Cells(daResultRow, 2).Value & "※このファイルのパスワードが不正のため、検索が中止しました。"
                    GoTo SearchEnd
                ElseIf G_inputPassWord = "" Then
                    '   コマンドボタンを押下した場合、処理を中止する
                    If MSGBOX_Flg = True Then
                        MsgBox("検索が中止しました。", Buttons:=MsgBoxStyle.OkOnly, Title:="提示")
                    End If
                    Exit Sub
                Else
                    G_PassWord = G_inputPassWord
                    ' This retry is tagged ReOpen, so a failure here ends the whole search through
                    ' the handler.
                    DocBook = appExcel.Workbooks.Open(getshortestpath(strFilename), , True, , G_PassWord)
                End If
            End If

            '検索結果books名を記録する
            ArrayBook = DocBook.Name

            'OPEN後のSHEETの数を読む
            DocBook.Activate()
            DocBook.Worksheets(1).Select()

            ' From here on, errors are untagged and end the search.
            daStepTag = ""
            '非表示シートの削除
            noDisplaySheetDelete(DocBook)


            ' Sheet numbers used below, whether entered directly or found by name, are 1-based
            ' positions in DocBook.Worksheets.
            daSheetCount = DocBook.Worksheets.Count


            '問題対応地央開発 SG-16 検索でシートに記録 start
            Dim daNumberSheetloop As Long
            daNumberSheetloop = 0

            ' daBooksNmArry is reused across books, but the first ReDim Preserve resizes it to 1.
            ' After the loop, UBound equals this book's sheet count and index n holds the name of
            ' sheet n.
            For Each daBooksFetch In DocBook.Worksheets
                daNumberSheetloop = daNumberSheetloop + 1
                ReDim Preserve daBooksNmArry(daNumberSheetloop)
                daBooksNmArry(daNumberSheetloop) = daBooksFetch.name

            Next
            '問題対応地央開発 SG-16 検索でシートに記録 end

            '検索開始、検索終了シート
            daShtStartNo = 0
            ' 999 is the marker for all sheets, so an entered sheet number of 999 also searches
            ' every sheet. Under Option Compare Text, Like ignores case.
            If SheetNoWK = "ALLSheets" Then
                daShtStartNo = 999
            ElseIf IsNumeric(SheetNoWK) = True Then
                daShtStartNo = CInt(SheetNoWK)
            Else
                ' Like treats SheetNoWK as a wildcard pattern. When several names match, the last
                ' one wins. For example, "Data*" against sheets data1 and DATA_old picks DATA_old.
                ' No match leaves 0 and the book is skipped.
                For daBooksMax = 1 To UBound(daBooksNmArry)
                    If daBooksNmArry(daBooksMax) Like SheetNoWK Then
                        daShtStartNo = daBooksMax
                    End If
                Next
            End If

            ' A zero start number skips all searching, but the book is still closed below.
            If daShtStartNo <> 0 Then
                If daShtStartNo = 999 Then
                    daShtNo = 1
                Else
                    daShtNo = daShtStartNo
                End If

                ' In all-sheets mode, daShtNo walks from 1 to daSheetCount. In single-sheet mode,
                ' the Else at the loop's end leaves after one pass.
                Do While daShtStartNo <> 0 And daSheetCount >= daShtNo
                    '検索対象シートをセット
                    DocSheet = appExcel.Workbooks(ArrayBook).Worksheets(daShtNo)


                    ' Every change made to the source sheet here and below, such as alignment,
                    ' fill colours, red text, unmerging, cleared comments and ungrouped shapes, is
                    ' thrown away because the book is closed with Close(False).
                    With DocSheet.Cells
                        .HorizontalAlignment = Microsoft.Office.Interop.Excel.Constants.xlGeneral
                        .ShrinkToFit = False
                        .WrapText = False
                        .AddIndent = False

                    End With


                    ' Cell search is governed by TextSelectFlg and shape search by ChartSelectFlg,
                    ' so one sheet can get both passes.
                    If TextSelectFlg = True Then


                        Dim daRetsuTo As Long
                        Dim daGyouTo As Long

                        Dim daGyouFrom As Long

                        ' daGyouTo and daRetsuTo are one past the used rows and columns; for
                        ' example UsedRange starting at row 3 with 5 rows gives daGyouTo 8.
                        daGyouTo = DocSheet.UsedRange.Row + DocSheet.UsedRange.Rows.Count
                        daRetsuTo = DocSheet.UsedRange.Column + DocSheet.UsedRange.Columns.Count

                        ' The window is clipped to the used rows. With rows 3 to 7 used, daGyouTo
                        ' is 8. Then Gyou_From 2 with Gyou_To 5 gives rows 2 to 5, Gyou_To 20
                        ' gives rows 2 to 8, and Gyou_From 10 gives the single row 10.
                        daGyouFrom = Gyou_From
                        If Gyou_From > daGyouTo Then
                            daGyouFrom = Gyou_From
                            daGyouTo = Gyou_From
                        ElseIf Gyou_To < daGyouTo Then
                            daGyouTo = Gyou_To
                        End If

                        ' The window never spans more than 100 columns, and the copied source rows
                        ' use the same limit.
                        If daRetsuTo > 100 Then
                            daRetsuTo = 100
                        End If

                        ' A single-row window is built directly and is never Nothing. Any other
                        ' window is intersected with UsedRange, and Intersect returns Nothing when
                        ' they do not overlap.
                        If daGyouFrom = daGyouTo Then
                            daSearchRange = DocSheet.Range(DocSheet.Cells(Gyou_From, 1), DocSheet.Cells(Gyou_From, daRetsuTo))
                        Else
                            daSearchRange = appExcel.Intersect(DocSheet.UsedRange, DocSheet.Range(DocSheet.Cells(daGyouFrom, 1), DocSheet.Cells(daGyouTo, daRetsuTo)))
                        End If

                        '検索対象のSHEET名とCELL範囲をステータスバーに出力する
                        appExcel.StatusBar = "***EXCELファイルを検索中: " & daPrjLoop & "/" & G_Projectcount & " " & _
                            DocBook.Name & "[" & DocSheet.Name & "] の情報を読み込んでいます"

                        ' In this mode the window is copied to column F without testing any key,
                        ' and one linked line is written per sheet row. A window that misses the
                        ' used range goes to the Else branch, whose IsNothing test skips it.
                        If FlgNotsearch And Not IsNothing(daSearchRange) Then
                            'シートの内容を設定する
                            daSearchSheet = daSearchRange
                            ' The paste starts at column F one row below the book header, which is
                            ' the first row the loop below fills, so copied row k lines up with
                            ' the links for source row k.
                            sourcelin = ResultSheet.Cells(daResultRow + 1, 6)
                            daSearchSheet.Copy(sourcelin)
                            For daSearchRow = daSearchRange.Row To daSearchRange.Row + daSearchRange.Rows.Count - 1
                                daResultRow = daResultRow + 1
                                With ResultSheet
                                    ' Both links point at column A of the sheet row, for example
                                    ' 'Sheet1'!$A$5. Column B uses the listed path and shows the
                                    ' book name. Column C uses the opened book's own path and
                                    ' shows the sheet name with the row number.
                                    .Hyperlinks.Add(.Cells(daResultRow, 2), strFilename, "'" & DocSheet.Name & "'!" & _
                                                    DocSheet.Cells(daSearchRow, 1).Address, , ArrayBook)
                                    .Hyperlinks.Add(.Cells(daResultRow, 3), DocBook.Path & "\" & DocBook.Name, _
                                               "'" & DocSheet.Name & "'!" & _
                                               DocSheet.Cells(daSearchRow, 1).Address, , _
                                               DocSheet.Name & "<第" & daSearchRow & "行>")

                                    .Range("A" & daResultRow & ":" & "E" & daResultRow).Borders.LineStyle = XlLineStyle.xlContinuous
                                End With
                            Next
                        Else

                            ' Merged areas are split into single cells before any cell is read,
                            ' coloured or copied. The source file keeps its merges because the
                            ' book is not saved.
                            If Not IsNothing(daSearchRange) Then daSearchRange.Cells.UnMerge()

                            '検索結果を書き込む配列の初期化
                            ReDim daAddrHandle(0)
                            ReDim daColmHandle(0)
                            ReDim daColors(0)
                            ReDim daSearchAreaR(0)

                            'sheet名、bookの開始結果行を記録する
                            appExcel.StatusBar = "***EXCELファイルを検索中: " & daPrjLoop & "/" & G_Projectcount & " " & _
                         DocBook.Name & "[" & DocSheet.Name & "] を検索しています。"

                            If IsNothing(daSearchRange) Then

                            Else
                                ' Here daSearchRow and daSearchColm are 1-based positions inside
                                ' daSearchRange, not sheet coordinates. Cells(r, c).Row and
                                ' .Column convert them to sheet coordinates when they are stored.
                                For daSearchRow = 1 To daSearchRange.Rows.Count
                                    Dim daTmpMoji
                                    Dim daPriMoji As String
                                    daTmpMoji = ""
                                    daPriMoji = ""


                                    For daSearchColm = 1 To daSearchRange.Columns.Count
                                        '       1行にあるデータを1セットにして検索
                                        '       1セットの検索は、キーごとに実施

                                        If System.Convert.ToString(daSearchRange(daSearchRow, daSearchColm)) <> "" Then
                                            ' The flag is per cell. A cell counts as a hit when
                                            ' any one key matches.
                                            daSearchData = False
                                            If RegularExpressionFlg Then
                                                For daKey1 = 1 To UBound(RegKey_table)

                                                    ' 正規表現で検索を実施する
                                                    Dim daTestResult As Boolean
                                                    ' RegKey_table holds VBScript RegExp objects. Test
                                                    ' only reports whether the pattern occurs, and
                                                    ' Execute below gathers the individual matches.
                                                    daTestResult = RegKey_table(daKey1).test(daSearchRange(daSearchRow, daSearchColm))

                                                    If daTestResult Then
                                                        daSearchData = True

                                                        '    検索結果を集めるためのセルを色付けにする
                                                        daSearchCell = daSearchRange.Cells(daSearchRow, daSearchColm)
                                                        '背景色を設定する
                                                        With daSearchCell.Interior
                                                            ' Matching cells get fill colour 27, and their
                                                            ' matched characters turn red below.
                                                            .ColorIndex = 27
                                                            .Pattern = Microsoft.Office.Interop.Excel.Constants.xlSolid
                                                        End With


                                                        '    検索結果を取得する
                                                        daMatches = RegKey_table(daKey1).Execute(daSearchRange.Cells(daSearchRow, daSearchColm))

                                                        For Each daMatch In daMatches
                                                            ' FirstIndex is 0-based and Characters is 1-based. A
                                                            ' match at FirstIndex 4 with length 3 therefore
                                                            ' colours characters 5 to 7.
                                                            daSearchCell.Characters(Start:=daMatch.firstindex + 1, length:=Len(daMatch.value)).Font.Color = vbRed
                                                            '2010.8.20 optimize start

                                                            If daTmpMoji <> "" Then
                                                                ' daTmpMoji collects this cell's matched texts and
                                                                ' daPriMoji the patterns that produced them, each
                                                                ' joined by line feeds. Adding Chr(10) to both sides
                                                                ' means a text counts as present when a stored line
                                                                ' ends with it: "cd" is found in "ab", LF, "cd".
                                                                ' This check ignores case.
                                                                If InStr(1, daTmpMoji & Chr(10), daMatch.value & Chr(10), vbTextCompare) = 0 Then
                                                                    '近いを保存
                                                                    If daAddrHandle(UBound(daAddrHandle)) = daSearchRange.Cells(daSearchRow, daSearchColm).Row Then
                                                                        If InStr(1, daColors(UBound(daColors)) & Chr(10), daMatch.value & Chr(10), vbTextCompare) = 0 Then
                                                                            daTmpMoji = daTmpMoji & Chr(10) & daMatch.value
                                                                            daPriMoji = daPriMoji & Chr(10) & RegKey_table(daKey1).Pattern
                                                                        End If

                                                                    Else
                                                                        daTmpMoji = daTmpMoji & Chr(10) & daMatch.value
                                                                        daPriMoji = daPriMoji & Chr(10) & RegKey_table(daKey1).Pattern

                                                                    End If
                                                                End If
                                                            Else
                                                                ' no hit then set new hit
                                                                If daAddrHandle(UBound(daAddrHandle)) = daSearchRange.Cells(daSearchRow, daSearchColm).Row Then
                                                                    If InStr(1, daColors(UBound(daColors)) & Chr(10), daMatch.value & Chr(10), vbTextCompare) = 0 Then
                                                                        daTmpMoji = daMatch.value
                                                                        daPriMoji = RegKey_table(daKey1).Pattern
                                                                    End If

                                                                Else
                                                                    daTmpMoji = daMatch.value
                                                                    daPriMoji = RegKey_table(daKey1).Pattern
                                                                End If

                                                            End If


                                                        Next
                                                    End If
                                                Next
                                            Else
                                                '文字列検索処理( 正規表現を使用しない場合 )
                                                For daKey1 = 1 To UBound(Key_Table)

                                                    ' StrOptionConv is applied to both the cell value
                                                    ' and the key before a binary InStr. Whether case or
                                                    ' character width is ignored therefore depends only
                                                    ' on upperLowerFlg and wideNarrowFlg.
                                                    If InStr(1, StrOptionConv(daSearchRange(daSearchRow, daSearchColm).value, upperLowerFlg, wideNarrowFlg), StrOptionConv(Key_Table(daKey1), upperLowerFlg, wideNarrowFlg), vbBinaryCompare) > 0 Then

                                                        daSearchData = True

                                                        '    検索結果を集めるためのセルを色付けにする
                                                        daSearchCell = daSearchRange.Cells(daSearchRow, daSearchColm)
                                                        '背景色を設定する
                                                        With daSearchCell.Interior
                                                            .ColorIndex = 27
                                                            .Pattern = Microsoft.Office.Interop.Excel.Constants.xlSolid
                                                        End With

                                                        '文字型を設定する
                                                        daIdx = InStr(1, StrOptionConv(daSearchRange(daSearchRow, daSearchColm).value, upperLowerFlg, wideNarrowFlg), StrOptionConv(Key_Table(daKey1), upperLowerFlg, wideNarrowFlg), vbBinaryCompare)
                                                        Do While daIdx <= Len(daSearchRange(daSearchRow, daSearchColm).value) And daIdx <> 0
                                                            daSearchCell.Characters(Start:=daIdx, length:=Len(Key_Table(daKey1))).Font.Color = vbRed

                                                            '2010.8.20 optimize start

                                                            If daTmpMoji <> "" Then
                                                                ' The same line-feed duplicate test as in the regex
                                                                ' branch is used here, but it goes through
                                                                ' StrOptionConv with a binary compare, so it follows
                                                                ' the same case and width rules as the search
                                                                ' itself.
                                                                If InStr(1, StrOptionConv(daTmpMoji, upperLowerFlg, wideNarrowFlg) & Chr(10), StrOptionConv(Key_Table(daKey1), upperLowerFlg, wideNarrowFlg) & Chr(10), vbBinaryCompare) = 0 Then
                                                                    '近いを保存
                                                                    If daAddrHandle(UBound(daAddrHandle)) = daSearchRange.Cells(daSearchRow, daSearchColm).Row Then
                                                                        If InStr(1, daColors(UBound(daColors)) & Chr(10), StrOptionConv(Key_Table(daKey1), upperLowerFlg, wideNarrowFlg) & Chr(10), vbBinaryCompare) = 0 Then
                                                                            ' Mid takes the text from the original cell value at
                                                                            ' the hit position. Column E therefore shows the
                                                                            ' cell's own spelling even when the match needed a
                                                                            ' case or width conversion.
                                                                            daTmpMoji = daTmpMoji & Chr(10) & Mid(daSearchRange(daSearchRow, daSearchColm).value, daIdx, Len(Key_Table(daKey1)))
                                                                            daPriMoji = daPriMoji & Chr(10) & Key_Table(daKey1)

                                                                        End If

                                                                    Else
                                                                        daTmpMoji = daTmpMoji & Chr(10) & Mid(daSearchRange(daSearchRow, daSearchColm).value, daIdx, Len(Key_Table(daKey1)))
                                                                        daPriMoji = daPriMoji & Chr(10) & Key_Table(daKey1)
                                                                    End If
                                                                End If
                                                            Else
                                                                ' no hit then set new hit
                                                                If daAddrHandle(UBound(daAddrHandle)) = daSearchRange.Cells(daSearchRow, daSearchColm).Row Then
                                                                    If InStr(1, StrOptionConv(daColors(UBound(daColors)), upperLowerFlg, wideNarrowFlg) & Chr(10), StrOptionConv(Key_Table(daKey1), upperLowerFlg, wideNarrowFlg) & Chr(10), vbBinaryCompare) = 0 Then
                                                                        daTmpMoji = Mid(daSearchRange(daSearchRow, daSearchColm).value, daIdx, Len(Key_Table(daKey1)))
                                                                        daPriMoji = Key_Table(daKey1)
                                                                    End If
                                                                Else
                                                                    daTmpMoji = Mid(daSearchRange(daSearchRow, daSearchColm).value, daIdx, Len(Key_Table(daKey1)))
                                                                    daPriMoji = Key_Table(daKey1)
                                                                End If

                                                            End If

                                                            daIdx = InStr(daIdx + Len(Key_Table(daKey1)), StrOptionConv(daSearchRange(daSearchRow, daSearchColm).value, upperLowerFlg, wideNarrowFlg), StrOptionConv(Key_Table(daKey1), upperLowerFlg, wideNarrowFlg), vbBinaryCompare)
                                                        Loop

                                                    End If
                                                Next
                                            End If

                                            ' A hit on a row not yet recorded appends one slot to
                                            ' each of the four arrays and stores the row and the
                                            ' hit's column. A further hit on the same row appends
                                            ' its texts and keys to that row's last slot. For
                                            ' example, hits "x" in B5 and "y" in D5 make one
                                            ' entry: row 5, column 2, texts "x" LF "y".
                                            If daSearchData Then

                                                '検索結果を取得を実施する
                                                '検索結果を作成する
                                                '同一区有るか否かの判断を行う
                                                If daAddrHandle(UBound(daAddrHandle)) <> daSearchRange.Cells(daSearchRow, daSearchColm).Row Then
                                                    ReDim Preserve daAddrHandle(UBound(daAddrHandle) + 1)
                                                    ReDim Preserve daColmHandle(UBound(daColmHandle) + 1)
                                                    daAddrHandle(UBound(daAddrHandle)) = daSearchRange.Cells(daSearchRow, daSearchColm).Row
                                                    daColmHandle(UBound(daColmHandle)) = daSearchRange.Cells(daSearchRow, daSearchColm).Column

                                                    ReDim Preserve daColors(UBound(daColors) + 1)
                                                    daColors(UBound(daColors)) = daTmpMoji

                                                    ReDim Preserve daSearchAreaR(UBound(daSearchAreaR) + 1)
                                                    daSearchAreaR(UBound(daSearchAreaR)) = daPriMoji

                                                Else
                                                    ' A cell can be a hit yet add nothing, when all its
                                                    ' texts were already recorded for this row.
                                                    If daTmpMoji <> "" Then

                                                        '2010/08/30 start
                                                        If daColors(UBound(daColors)) = "" Then
                                                            daColors(UBound(daColors)) = daTmpMoji
                                                        Else
                                                            daColors(UBound(daColors)) = daColors(UBound(daColors)) & Chr(10) & daTmpMoji
                                                        End If


                                                        '2010/08/30  end

                                                        If daSearchAreaR(UBound(daSearchAreaR)) = "" Then
                                                            daSearchAreaR(UBound(daSearchAreaR)) = daPriMoji
                                                        Else
                                                            daSearchAreaR(UBound(daSearchAreaR)) = daSearchAreaR(UBound(daSearchAreaR)) & Chr(10) & daPriMoji
                                                        End If

                                                    End If
                                                End If
                                            End If
                                        End If
                                        ' Both collectors are reset after every cell, so texts
                                        ' never carry over into the next cell.
                                        daTmpMoji = ""
                                        daPriMoji = ""
                                    Next
                                Next
                                '検索対象のSHEET名とCELL範囲をステータスバーに出力する
                                appExcel.StatusBar = "***EXCELファイルを検索中: " & daPrjLoop & "/" & G_Projectcount & " " & _
                                DocBook.Name & "[" & DocSheet.Name & "] 検索結果を作成しています。"

                                '検索結果をワークシートに書き出す
                                For daSearchRow = 1 To UBound(daAddrHandle)
                                    Dim daColorKeys() As String
                                    Dim daMemoKeys() As String

                                    ' The texts and the keys were appended in step, so line i of
                                    ' one pairs with line i of the other. Each line becomes its
                                    ' own result row, and a source row with three distinct matched
                                    ' texts yields three result rows, each holding a copy of that
                                    ' row.
                                    daColorKeys = Split(daColors(daSearchRow), Chr(10), , vbTextCompare)
                                    daMemoKeys = Split(daSearchAreaR(daSearchRow), Chr(10), , vbTextCompare)

                                    '  SG - 47 問題対応地方開発 :: 検索シートの書式のままで検索結果も作成 18/11/2013  ::: start
                                    '  18/11/2013 Modify for merge rows start
                                    For daSearchColm = 0 To UBound(daColorKeys)

                                        daResultRow = daResultRow + 1
                                        ' Each result line copies the source row up to daRetsuTo
                                        ' into column F of the result sheet.
                                        daSearchSheet = DocSheet.Range(DocSheet.Cells(daAddrHandle(daSearchRow), 1), DocSheet.Cells(daAddrHandle(daSearchRow), daRetsuTo))
                                        sourcelin = ResultSheet.Cells(daResultRow, 6)
                                        With ResultSheet
                                            ' Copying a row also copies the shapes anchored on it.
                                            ' Counting shapes first lets the extra ones be
                                            ' deleted, from the highest index down, so the indexes
                                            ' still to be deleted stay valid. With 4 shapes before
                                            ' and 6 after, 6 and then 5 are deleted.
                                            daShapeStr = .Shapes.Count
                                            .Range("A" & daResultRow & ":" & "E" & daResultRow).Borders.LineStyle = XlLineStyle.xlContinuous
                                            daSearchSheet.Copy(sourcelin)
                                            ' Column D receives the key or pattern, and column E
                                            ' the text it matched.
                                            .Cells(daResultRow, 4) = daMemoKeys(daSearchColm)
                                            .Cells(daResultRow, 5) = daColorKeys(daSearchColm)
                                            '  SG - 47 問題対応地方開発 :: 検索シートの書式のままで検索結果も作成 18/11/2013  ::: end
                                            '    検索対象が図形の時のコピーされた図形を削除する start
                                            If daShapeStr < .Shapes.Count Then
                                                For daIdx = .Shapes.Count To daShapeStr + 1 Step -1
                                                    .Shapes.Item(daIdx).Delete()
                                                Next
                                            End If
                                            '    検索対象が図形の時のコピーされた図形を削除する end
                                            .Hyperlinks.Add(.Cells(daResultRow, 2), strFilename, "'" & DocSheet.Name & "'!" & _
                                                            DocSheet.Cells(daAddrHandle(daSearchRow), daColmHandle(daSearchRow)).Address, , ArrayBook)
                                            .Hyperlinks.Add(.Cells(daResultRow, 3), DocBook.Path & "\" & DocBook.Name, _
                                                       "'" & DocSheet.Name & "'!" & _
                                                       DocSheet.Cells(daAddrHandle(daSearchRow), daColmHandle(daSearchRow)).Address, , _
                                                       DocSheet.Name & "<第" & daAddrHandle(daSearchRow) & "行>")
                                        End With
                                    Next
                                    '  18/11/2013 Modify for merge rows end
                                Next
                            End If

                        End If
                    End If


                    ' Shape search is skipped when shapes are not selected or when Key_Table has
                    ' nothing beyond index 0.
                    If ChartSelectFlg = False Or UBound(Key_Table) = 0 Then

                    Else

                        appExcel.StatusBar = "***EXCELファイルを検索中: " & daPrjLoop & "/" & G_Projectcount & " " & _
                        DocBook.Name & "[" & DocSheet.Name & "] 図形を作成しています。"


                        Dim daShapeCount As Long
                        Dim daShapeCounted As Long

                        'コメント削除
                        daStepTag = "コメント削除"

                        With DocSheet
                            If .Comments.Count > 0 Then
                                ' A1:IV65536 covers the whole .xls grid.
                                .Range("a1:iv65536").ClearComments()
                            End If

                            '  結合図形解除 start
                            daShapeCount = .Shapes.Count
                            ' At most one group is deleted here: the first group whose top edge is
                            ' less than 10 points from the top of the sheet.
                            If daShapeCount >= 1 Then
                                daStepTag = "結合図形解除"
                                For daShapeCounted = 1 To daShapeCount
                                    If .Shapes.Item(daShapeCounted).Type = MsoShapeType.msoGroup And _
                                        .Shapes.Item(daShapeCounted).Top < 10 Then
                                        .Shapes.Item(daShapeCounted).Delete()
                                        Exit For
                                    End If
                                Next

                                ' 結合図形をBREAKする
                                Do While True
                                    daDeleted = False
                                    daShapeCount = .Shapes.Count
                                    For daShapeCounted = 1 To daShapeCount
                                        If .Shapes.Item(daShapeCounted).Type = MsoShapeType.msoGroup Then
                                            .Shapes.Item(daShapeCounted).Ungroup()
                                            ' A group that could not be ungrouped leaves the count
                                            ' as it was, so the loop ends once no group comes apart.
                                            daDeleted = .Shapes.Count <> daShapeCount
                                        End If
                                    Next

                                    If daDeleted = False Then
                                        Exit Do
                                    End If
                                Loop


                                '  結合図形解除 end
                                '位置座標を取得する
                                'wordart textbox
                                daStepTag = "図形検索"
                                daShapeCount = .Shapes.Count
                                For daShapeCounted = 1 To daShapeCount

                                    daShapeText = ""
                                    daShapes = .Shapes.Item(daShapeCounted)

                                    daShapeText = daShapes.TextFrame.Characters.Text
                                    daShapeName = daShapes.Name
                                    daShapeLeftCell = daShapes.TopLeftCell.Address
                                    ' Removing the dollar signs turns "$B$3" into "B3" for the
                                    ' link label.
                                    daShapeLeftCell = daShapeLeftCell.Replace("$", "")
                                    daShapeVert = daShapes.Height
                                    daShapeHiz = daShapes.Width

                                    '検索を実施する
                                    If Trim(daShapeText) <> "" Then
                                        ' Line feeds are removed before matching, so a key broken
                                        ' across lines in the shape, such as "ab" LF "cd" searched
                                        ' for "bc", still matches.
                                        daShapeM = daShapeText.Replace(Chr(10), "")
                                        daSearchData = False
                                        If RegularExpressionFlg Then
                                            '正規表現検索
                                            For daKey1 = 1 To UBound(Key_Table)

                                                ' 正規表現で検索を実施する
                                                Dim daTestResult As Boolean
                                                ' Shape search stops at the first key that matches
                                                ' and colours no characters. It only decides whether
                                                ' the shape is copied.
                                                daTestResult = RegKey_table(daKey1).test(daShapeM)

                                                If daTestResult Then
                                                    daSearchData = True
                                                    Exit For
                                                End If
                                            Next
                                        Else
                                            '通常検索
                                            For daKey1 = 1 To UBound(Key_Table)
                                                If InStr(1, StrOptionConv(daShapeM, upperLowerFlg, wideNarrowFlg), StrOptionConv(Key_Table(daKey1), upperLowerFlg, wideNarrowFlg), vbBinaryCompare) > 0 Then
                                                    daSearchData = True
                                                    Exit For
                                                End If
                                            Next
                                        End If

                                        If daSearchData Then
                                            daResultRow = daResultRow + 1
                                            With ResultSheet
                                                ' The link's display text names the sheet and the
                                                ' shape's top-left cell, for example Sheet1<図形:B3>.
                                                .Hyperlinks.Add(.Cells(daResultRow, 2), DocBook.Path & "\" & DocBook.Name, _
                                                                "'" & DocSheet.Name & "'!" & daShapes.TopLeftCell.Address, , _
                                                                DocSheet.Name & "<図形:" & daShapeLeftCell & ">")

                                                ' Excel caps row height at 409 points. A shape 100
                                                ' points tall gets a 105-point row, while one of 500
                                                ' gets 409. The threshold 404 plus 5 meets the cap
                                                ' exactly.
                                                If daShapeVert > 404 Then
                                                    .Rows(daResultRow).RowHeight = 409
                                                Else
                                                    .Rows(daResultRow).RowHeight = daShapeVert + 5
                                                End If

                                            End With
                                            'Copy
                                            daShapes.Copy()
                                            ' 図形を貼り付ける
                                            ResultSheet.Paste(ResultSheet.Cells(daResultRow, 3))
                                            daIdx = ResultSheet.Shapes.Count
                                            With ResultSheet
                                                ' The shape is aligned to the left of column C and
                                                ' the top of its own row. xlMove makes it move with
                                                ' the cells without being resized, and PrintObject
                                                ' includes it in printouts.
                                                .Shapes.Item(daIdx).Left = .Columns(3).Left
                                                .Shapes.Item(daIdx).Top = .Rows(daResultRow).Top
                                                With CObj(.Shapes.Item(daIdx))
                                                    .Placement = XlPlacement.xlMove
                                                    .PrintObject = True
                                                End With
                                            End With
                                        End If
                                    End If
                                Next

                            End If

                        End With
                        ' Clearing the tag sends later errors on this sheet to the final handler
                        ' branch.
                        daStepTag = ""
                    End If

                    ' Only all-sheets mode moves on to the next sheet. A single chosen sheet ends
                    ' the loop after one pass.
                    If daShtStartNo = 999 Then
                        daShtNo = daShtNo + 1

                        If daShtNo > daSheetCount Then
                            Exit Do
                        End If

                    Else
                        Exit Do
                    End If
                Loop

            End If

            '次のBooksを評価する

            ' セッションにMemory充填防止処理を行う
            appExcel.CutCopyMode = 0
            appExcel.Workbooks(ArrayBook).Activate()

            ' The book is closed without saving, which discards every change made to it during the
            ' search.
            appExcel.ActiveWorkbook.Close(False)

' The skip-password path arrives here with no book open, so it bypasses the close above.
SearchEnd:
        Next

        '問題対応地央開発 SG-24 検索完了後中央寄せの解除 start
        With ResultSheet.Cells
            ' These settings reset ResultSheet's cell alignment after all books have been
            ' processed.
            .HorizontalAlignment = Microsoft.Office.Interop.Excel.Constants.xlGeneral

            .ShrinkToFit = False
            .WrapText = False
            .AddIndent = False
        End With

        Exit Sub

EditHandler:
        ' A handled tag resumes at the line after the one that failed. Each branch first sets
        ' whatever the following lines rely on.
        If daStepTag = "FileDateTime" Then
            wrtfiletime = "取得できない"
            Resume Next
        End If

        If daStepTag = "結合図形解除" Then
            Resume Next
        End If

        If daStepTag = "図形検索" Then
            daShapeText = ""
            Resume Next
        End If

        ' Any failure of the first Open is treated as a password problem, whatever its cause.
        If daStepTag = "Open" Then
            daPwFlg = True
            Resume Next
        End If

        ' A failed reopen with the entered password ends the whole search, not just this book.
        If daStepTag = "ReOpen" Then
            If MSGBOX_Flg = True Then
                MsgBox("パスワードが不正のため、検索が中止しました。", Buttons:=MsgBoxStyle.OkOnly, Title:="提示")
            End If
            Exit Sub
        End If

        ' Any untagged error makes Excel visible, optionally shows its description, and ends the
        ' search.
        appExcel.Visible = True

        If MSGBOX_Flg = True Then
            MsgBox("検索編集のエラーが発生しました。" & vbLf & vbLf & Err.Description, Buttons:=MsgBoxStyle.OkOnly, Title:="提示")

        End If
        Exit Sub

    End Sub

End Class
