' Provides the helpers behind the Excel search: folding width and case before matching, trimming
' and byte-based string measuring, formatting dates and amounts, preparing the result sheet,
' rewriting hyperlinks, and collecting the folders to search. Every width converter goes through
' transhulffull, which swaps characters by position between paired half-width and full-width
' tables, and StrOptionConv chains these with LCase according to the search options. g_getpath
' fills the class-level G_Path array from a start folder and walks subfolders only when
' SubFolderSearchFlg is set. With Option Compare Text, plain = and <> between strings in this
' class ignore case.
Option Compare Text
Option Explicit On
Imports Microsoft.Office.Interop
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.IO

Partial Public Class ExcelGreperTools
    Private strpath As String
    ''' <summary>
    ''' Read by g_getpath: when False, only the given folder goes into G_Path.
    ''' </summary>
    Private SubFolderSearchFlg As Boolean
    ''' <summary>
    ''' Filled by usePassword with whatever the input box returns.
    ''' </summary>
    Private G_inputPassWord As String
    ''' <summary>
    ''' Shared across instances; g_getpath shows its error message only when this is True.
    ''' </summary>
    Private Shared MSGBOX_Flg As Boolean
    Private workbook As Excel.Workbook
    ''' <summary>
    ''' Each half/full table pair is matched by position, so the i-th character of one converts to
    ''' the i-th character of the other. The two strings of a pair must stay the same length and in
    ''' the same order.
    ''' </summary>
    Private Const str_half_num As String = "1234567890"
    Private Const str_full_num As String = "１２３４５６７８９０"
    Private Const str_half_kigo As String = "/･*,､｡.!#$%&()=-+\;:{}<>?_ "
    Private Const str_full_kigo As String = "／・＊，、。．！＃＄％＆（）＝－＋￥；：｛｝＜＞？＿　"
    Private Const str_half_kana As String = "ｱｲｳｴｵｶｷｸｹｺｻｼｽｾｿﾀﾁﾂﾃﾄﾅﾆﾇﾈﾉﾊﾋﾌﾍﾎﾏﾐﾑﾒﾓﾔﾕﾖﾗﾘﾙﾚﾛﾜｦﾝ"
    Private Const str_full_kana As String = "アイウエオカキクケコサシスセソタチツテトナニヌネノハヒフヘホマミムメモヤユヨラリルレロワヲン"
    Private Const str_half_alpha As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"
    Private Const str_full_alpha As String = "ａｂｃｄｅｆｇｈｉｊｋｌｍｎｏｐｑｒｓｔｕｖｗｘｙｚＡＢＣＤＥＦＧＨＩＪＫＬＭＮＯＰＱＲＳＴＵＶＷＸＹＺ"
    ''' <summary>
    ''' Slot 0 is left unused; g_getpath stores the folders from index 1, each ending with "\".
    ''' </summary>
    Private G_Path() As String

    ''' <summary>
    ''' Collects the names of hidden sheets first and deletes them afterwards by name. Deleting
    ''' inside the index loop would shift the remaining indexes and skip sheets.
    ''' </summary>
    Private Sub noDisplaySheetDelete(ByVal objBook As Excel.Workbook)
        Dim i As Long
        Dim ii As Long
        Dim arrSheet() As String
        With objBook
            ii = 0
            ' arrSheet(0) stays empty so that names start at index 1 and UBound equals the number
            ' of hidden sheets found. With none found, the delete loop runs zero times.
            ReDim arrSheet(0)
            For i = 1 To .Worksheets.Count
                If .Worksheets(i).Visible = False Then
                    ii = ii + 1
                    ReDim Preserve arrSheet(ii)
                    arrSheet(ii) = .Worksheets(i).Name
                End If
            Next
            ' Alerts are turned off so that Delete does not stop for a confirmation prompt, then
            ' turned back on.
            appExcel.DisplayAlerts = False
            For i = 1 To UBound(arrSheet)
                .Worksheets(arrSheet(i)).Delete()
            Next

            appExcel.DisplayAlerts = True
        End With
    End Sub
    Private Function selectResultSheetMake()
        With workbook
            ' Copy(Before:=last sheet) inserts the copy just ahead of the old last sheet. Once
            ' Sheets.Count has grown by one, the copy is at index Count - 1.
            .Worksheets("雛形").Copy(.Worksheets(.Sheets.Count))
            Dim resultsheet As Excel.Worksheet = .Worksheets(.Sheets.Count - 1)
            ' The rename raises an Excel error if a sheet named 検索結果 already exists in the book.
            resultsheet.Name = "検索結果"
            resultsheet.Visible = Excel.XlSheetVisibility.xlSheetVisible
            selectResultSheetMake = resultsheet

        End With
    End Function


    Private Sub addarray(ByRef strarray() As String,
                    ByVal pulsnum As Integer)

        ' Grows the array by pulsnum slots and keeps the existing elements. The array must already
        ' be dimensioned for UBound to work.
        ReDim Preserve strarray(UBound(strarray) + pulsnum)

    End Sub

    'エクセル関連
    Private Sub usePassword(ByVal strFileName)
        ' The default response is the skip text, and the dialog returns "" when cancelled, so
        ' callers can tell a skip, a cancel and a typed password apart from G_inputPassWord.
        G_inputPassWord = InputBox(strFileName & "パスワードを確認中" & vbLf & "パスワードを入力してください。" & vbLf & "※注意:パスワードをかけている全てファイルは今回のパスワードを使います。" & vbLf & "パスワードが不正の場合、検索が中止します。" & vbLf & "このファイルをスキップする場合、【確認】をクリックしてください。" & vbLf & "検索を中止する場合、【取消】をクリックしてください。", "パスワードを入力", "このファイルをスキップ")
    End Sub

    ''' <summary>
    ''' For each position i, replaces every occurrence of the i-th character of one table with the
    ''' i-th character of the other. Direction: getfull True maps half to full. With the number
    ''' tables, "A1" becomes "A１"; with getfull False, "Ａ２" becomes "Ａ2".
    ''' </summary>
    Private Function transhulffull(ByVal strhulf As String, ByVal strfull As String, ByVal strbefore As String, ByVal getfull As Boolean) As String
        Dim i As Integer

        transhulffull = strbefore
        For i = 1 To Len(strhulf)
            If getfull Then
                transhulffull = transhulffull.Replace(Mid(strhulf, i, 1), Mid(strfull, i, 1))
            Else

                transhulffull = transhulffull.Replace(Mid(strfull, i, 1), Mid(strhulf, i, 1))
            End If
        Next
    End Function

    Private Function getfullnum(ByVal strbefore As String) As String
        getfullnum = transhulffull(str_half_num, str_full_num, strbefore, True)
    End Function
    Private Function gethulfnum(ByVal strbefore As String) As String
        gethulfnum = transhulffull(str_half_num, str_full_num, strbefore, False)
    End Function
    Private Function getfullkigo(ByVal strbefore As String) As String
        getfullkigo = transhulffull(str_half_kigo, str_full_kigo, strbefore, True)
    End Function
    Private Function gethulfkigo(ByVal strbefore As String) As String
        gethulfkigo = transhulffull(str_half_kigo, str_full_kigo, strbefore, False)
    End Function
    Private Function getfullkana(ByVal strbefore As String) As String
        getfullkana = transhulffull(str_half_kana, str_full_kana, strbefore, True)
    End Function
    Private Function gethulfkana(ByVal strbefore As String) As String
        gethulfkana = transhulffull(str_half_kana, str_full_kana, strbefore, False)
    End Function
    Private Function getfullalpha(ByVal strbefore As String) As String
        getfullalpha = transhulffull(str_half_alpha, str_full_alpha, strbefore, True)
    End Function
    Private Function gethulfalpha(ByVal strbefore As String) As String
        gethulfalpha = transhulffull(str_half_alpha, str_full_alpha, strbefore, False)
    End Function

    Private Function getfullstr(ByVal strbefore As String) As String
        strbefore = getfullnum(strbefore)
        strbefore = getfullkigo(strbefore)
        strbefore = getfullkana(strbefore)
        strbefore = getfullalpha(strbefore)
        getfullstr = strbefore
    End Function

    ''' <summary>
    ''' Runs the four half-width conversions in turn. Full-width katakana ends up as half-width
    ''' katakana, so two strings that differ only in width compare equal once both have passed
    ''' through this.
    ''' </summary>
    Private Function gethulfstr(ByVal strbefore As String) As String
        strbefore = gethulfnum(strbefore)
        strbefore = gethulfkigo(strbefore)
        strbefore = gethulfkana(strbefore)
        strbefore = gethulfalpha(strbefore)
        gethulfstr = strbefore
    End Function

    ''' <summary>
    ''' Folds case unless upperLowerFlg is set, and full width to half width unless wideNarrowFlg is
    ''' set, so that a binary comparison tells apart only what the options ask for.
    ''' </summary>
    Private Function StrOptionConv(ByVal strbefore As String, ByVal upperLowerFlg As Boolean, ByVal wideNarrowFlg As Boolean) As String
        If Not wideNarrowFlg Then
            strbefore = gethulfstr(strbefore)
        End If
        If Not upperLowerFlg Then
            strbefore = LCase(strbefore)
        End If
        StrOptionConv = strbefore
    End Function

    ''' <summary>
    ''' Clears an earlier search's results below the header row and makes 検索結果 the active sheet.
    ''' </summary>
    Private Sub sheetInit()
        With ResultSheet
            ' Deletes everything from row 2 down to 65536 and keeps the header in row 1. Rows
            ' beyond 65536 are not cleared.
            .Rows("2:65536").Delete()
            .Activate()
        End With
    End Sub

    ''' <summary>
    ''' Turns a digit string into a dated form. With 8 characters it gives "yyyy-mm-dd", with 6 it
    ''' gives "yyyy/mm", and any other length is returned trimmed. Blank or all-zero input gives "".
    ''' </summary>
    Private Function getSeirekiFormat(ByVal beforestr As String, ByVal seirekiflg As Boolean) As String
        Dim afstr As String = ""
        Dim gengou As Integer
        Dim nendo As Integer
        Dim tuki As String
        Dim hi As String
        Dim tmpstr As String

        tmpstr = Trim(beforestr)
        ' Dropping every "0" reveals strings made only of zeros and blanks, such as "00000000",
        ' which count as no date.
        tmpstr = tmpstr.Replace("0", "")
        If tmpstr = "" Then
            getSeirekiFormat = ""
        Else
            tmpstr = Trim(beforestr)
            If Len(tmpstr) = 8 Then
                ' When seirekiflg is set, the first four characters are taken as the year, so
                ' "20240115" becomes "2024-01-15".
                If seirekiflg Then
                    afstr = Left(tmpstr, 4)
                    tuki = Mid(tmpstr, 5, 2)
                    hi = Right(tmpstr, 2)
                Else
                    ' Otherwise the first digit selects an offset and the next three digits form
                    ' the year added to it. For example, "40300401" gives 4, 30 → 1988 + 30 =
                    ' 2018, and the result "2018-04-01". A non-digit here makes the Integer
                    ' conversion throw. A first digit outside 1-4 leaves the year part empty.
                    gengou = Left(tmpstr, 1)
                    nendo = Mid(tmpstr, 2, 3)
                    tuki = Mid(tmpstr, 5, 2)
                    hi = Right(tmpstr, 2)
                    If gengou = 1 Then
                        afstr = 1867 + nendo
                    ElseIf gengou = 2 Then
                        afstr = 1911 + nendo
                    ElseIf gengou = 3 Then
                        afstr = 1925 + nendo
                    ElseIf gengou = 4 Then
                        afstr = 1988 + nendo
                    End If
                End If
                getSeirekiFormat = afstr & "-" & tuki & "-" & hi
            ElseIf Len(tmpstr) = 6 Then
                If seirekiflg Then
                    afstr = Left(tmpstr, 4)
                    tuki = Mid(tmpstr, 5, 2)

                Else
                    gengou = Left(tmpstr, 1)
                    ' The six-character form packs the same layout without a day: "403004" gives
                    ' 1988 + 30 and the result "2018/04".
                    nendo = Mid(tmpstr, 2, 3)
                    tuki = Mid(tmpstr, 5, 2)
                    If gengou = 1 Then
                        afstr = 1867 + nendo
                    ElseIf gengou = 2 Then
                        afstr = 1911 + nendo
                    ElseIf gengou = 3 Then
                        afstr = 1925 + nendo
                    ElseIf gengou = 4 Then
                        afstr = 1988 + nendo
                    End If
                End If
                getSeirekiFormat = afstr & "/" & tuki
            Else
                getSeirekiFormat = tmpstr

            End If
        End If
    End Function


    Private Function getkingakuformat(ByVal kingaku As String) As String
        Dim tmpstr As String = ""
        Dim afstr As String
        Dim i As Integer
        Dim lastlen As Integer
        Dim kingakunum As Double

        If IsNumeric(kingaku) Then
            ' The round trip through Double rewrites the text in its shortest numeric form, so
            ' "001234" is grouped as "1234" → "1,234".
            kingakunum = kingaku
            afstr = kingakunum
            ' Only the digits before the decimal point are grouped; the fraction follows as it is.
            lastlen = InStr(afstr & ".", ".") - 1
            tmpstr = Mid(afstr, lastlen + 1)
            For i = 1 To lastlen
                tmpstr = Mid(afstr, lastlen - i + 1, 1) & tmpstr
                ' Counting from the right, a comma goes before every third digit except the
                ' leftmost, so "1234567" becomes "1,234,567" and "-123456.5" "-123,456.5".
                If i < lastlen AndAlso i Mod 3 = 0 AndAlso Mid(afstr, lastlen - i, 1) <> "-" Then
                    tmpstr = "," & tmpstr
                End If
            Next
            getkingakuformat = tmpstr
        Else
            ' Non-numeric text is returned unchanged.
            getkingakuformat = kingaku

        End If
    End Function


    ''' <summary>
    ''' Equality after trimstr has removed spaces, tabs and line feeds from both ends. Under text
    ''' comparison the = also ignores case.
    ''' </summary>
    Private Function comparetrim(ByVal str1 As String, ByVal str2 As String) As Boolean

        Dim station1 As String
        Dim station2 As String
        station1 = trimstr(str1)
        station2 = trimstr(str2)

        If station1 = station2 Then

            comparetrim = True
        Else
            comparetrim = False
        End If

    End Function

    ''' <summary>
    ''' Repeats until a pass leaves the length unchanged. Each pass applies Trim and then strips one
    ''' tab or LF from each end, so mixed runs are peeled layer by layer. For example, vbTab &amp; "
    ''' a " &amp; vbLf loses the tab and LF on pass 1 and the spaces on pass 2. Carriage returns are
    ''' kept.
    ''' </summary>
    Private Function trimstr(ByVal basestr As String) As String
        Dim station As String
        Dim cutstr As String
        Dim lastlen As Long
        station = basestr
        lastlen = -1

        Do While lastlen <> Len(station)
            lastlen = Len(station)
            station = Trim(station)
            If station = "" Then
                Exit Do
            End If
            cutstr = Left(station, 1)
            If vbTab = cutstr Or vbLf = cutstr Then
                If 1 < Len(station) Then
                    station = Mid(station, 2)
                Else
                    station = ""
                End If
            End If
            If station = "" Then
                Exit Do
            End If
            cutstr = Right(station, 1)
            If vbTab = cutstr Or vbLf = cutstr Then
                If 1 < Len(station) Then
                    station = Mid(station, 1, Len(station) - 1)
                Else
                    station = ""
                End If
            End If
            If station = "" Then
                Exit Do
            End If
        Loop
        trimstr = station
    End Function
    ''' <summary>
    ''' Substring by byte positions under Encoding.Default. start is a 1-based byte offset, and
    ''' length is in bytes, with 0 meaning to the end. A character that straddles a boundary is
    ''' included whole.
    ''' </summary>
    Private Function midashulf(ByRef strtgt As String, ByVal start As Long, Optional ByVal length As Long = 0) As String
        ' start <= 0 or a negative length falls through with no return value, so the result is
        ' Nothing. A start past the last byte also yields Nothing, because tmpstart stays 0.
        If start <= 0 Then
        ElseIf length < 0 Then
        Else
            Dim tmp As String
            Dim tmpstart As Long = 0
            Dim bytecount As Long = 0

            Dim tmpend As Long
            Dim endpos As Long
            If length = 0 Then
                tmpend = 0
            Else
                tmpend = start + length - 1
            End If
            endpos = Len(strtgt)
            For i As Long = 1 To endpos
                Dim c As String = Mid(strtgt, i, 1)
                Dim charlen As Long = System.Text.Encoding.Default.GetByteCount(c)
                ' For example, with "aあb" where あ counts as two bytes, start 2 and length 1: 'a'
                ' covers byte 1 and is skipped, while あ covers bytes 2-3, so it both starts and
                ' ends the slice and "あ" is returned.
                If start <= bytecount + charlen Then
                    If tmpstart = 0 Then
                        tmpstart = i
                    End If
                    If Not tmpend = 0 And tmpend <= bytecount + charlen Then
                        endpos = i
                        Exit For
                    End If
                End If
                bytecount = bytecount + charlen
            Next
            If 0 < tmpstart Then
                tmp = Mid(strtgt, CInt(tmpstart), CInt(endpos - tmpstart + 1))
            End If
            Return tmp
        End If
    End Function

    ''' <summary>
    ''' Joins with a line feed only when both parts are non-empty; an empty part contributes nothing
    ''' and adds no separator.
    ''' </summary>
    Private Function kaigyouconcat(ByVal strbase As String, ByVal stradd As String) As String
        Dim tmp As String
        tmp = ""
        If stradd <> "" Then
            If strbase <> "" Then
                tmp = strbase & vbLf & stradd
            Else
                tmp = stradd
            End If
        Else
            tmp = strbase
        End If
        kaigyouconcat = tmp
    End Function
    ''' <summary>
    ''' Byte length under Encoding.Default, matching the byte counting of midashulf.
    ''' </summary>
    Private Function lenashulf(ByVal tgtstr As String)
        Return System.Text.Encoding.Default.GetByteCount(tgtstr)
    End Function


    ''' <summary>
    ''' With trimming, text holding only spaces, tabs or line feeds counts as empty. Without it,
    ''' only "" does. Nothing counts as empty either way, since VB string comparison treats Nothing
    ''' as "".
    ''' </summary>
    Private Function isemptystr(ByVal tgtstr As String, Optional ByVal comparewithtrim As Boolean = True) As Boolean
        If comparewithtrim Then
            If comparetrim("", tgtstr) Then
                Return True
            Else
                Return False
            End If
        Else
            If "" = tgtstr Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    Private Function isnotemptystr(ByVal tgtstr As String, Optional ByVal comparewithtrim As Boolean = True) As Boolean
        Return Not isemptystr(tgtstr, comparewithtrim)
    End Function


    Public Sub hyperLinksSet(app As Excel.Application)
        Dim linkstr As String
        Dim linksubstr As String
        ' Replaces the class's application reference, so later calls that use appExcel work on
        ' this instance.
        appExcel = app
        ' F47 holds the text to replace in link addresses and F51 its replacement. String.Replace
        ' is case-sensitive and throws when F47 is empty.
        linkstr = appExcel.Worksheets("抽出").Range("F47").Value
        linksubstr = appExcel.Worksheets("抽出").Range("F51").Value
        Dim searchresultsheet As Object = appExcel.Worksheets("検索結果")
        Dim lastcell As Excel.Range = searchresultsheet.Range("B65536").End(Excel.XlDirection.xlUp)
        ' The range spans A2 to the last filled cell of column B, so only columns A and B are
        ' scanned.
        Dim rngbase As Excel.Range = searchresultsheet.Range("A2", lastcell)
        Dim r As Long
        Dim c As Long
        Dim celladdress As String
        Dim hyperlinkaddress As String
        Dim hyperlinksubaddress As String
        Dim rngtgt As Excel.Range
        ' With column B empty below the header, End(xlUp) stops at row 1 and there is nothing to
        ' process.
        If lastcell.Row < 2 Then
            MsgBox("見つかりません。",, "提示")
            Exit Sub
        End If
        For r = 1 To rngbase.Rows.Count
            For c = 1 To rngbase.Columns.Count

                rngtgt = rngbase.Cells(r, c)
                If 0 < rngbase.Cells(r, c).Hyperlinks.Count Then
                    celladdress = rngtgt.Hyperlinks(1).Address
                    hyperlinkaddress = celladdress.Replace(linkstr, linksubstr)

                    If "" = rngtgt.Hyperlinks(1).SubAddress Then
                        hyperlinksubaddress = ""
                    Else
                        hyperlinksubaddress = rngtgt.Hyperlinks(1).SubAddress
                    End If

                    ' Adds a link to the same cell with the rewritten address and the original
                    ' sub-address, so in-workbook targets are kept as they were.
                    searchresultsheet.Hyperlinks.Add(anchor:=rngtgt, Address:=hyperlinkaddress, SubAddress:=hyperlinksubaddress)
                End If
            Next
        Next
        searchresultsheet = Nothing
        MsgBox("ハイパーリンク設定済み",, "提示")
    End Sub


    ''' <summary>
    ''' Passed by reference to native code, so the field order and types must stay in this exact
    ''' sequence; CharSet.Auto keeps the strings in step with the Auto declaration below.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Private Structure OpenFileName
        Dim istructsize As Integer
        Dim hwndowner As IntPtr
        Dim hinstance As IntPtr
        Dim lpstrfilter As String
        Dim lpstrcustomfilter As String
        Dim nmaxcustfilter As Integer
        Dim nfilterindex As Integer
        Dim lpstrfile As String
        Dim nmaxfile As Integer
        Dim lpstrfiletitle As String
        Dim nmaxfiletitle As Integer
        Dim lpstrinitialdir As String
        Dim lpstrtitle As String
        Dim flags As Integer
        Dim nfileoffset As Short
        Dim nfileextension As Short
        Dim lpstrdefext As String
        Dim lcustdata As IntPtr
        Dim lpfnhook As IntPtr
        Dim lptemplatename As String
    End Structure

    Private Declare Auto Function getopenfilename Lib "comdlg32.dll" Alias "GetOpenFileName" (ByRef pOpenfilename As OpenFileName) As Boolean

    ''' <summary>
    ''' Shows the open-file dialog and returns the chosen full path, or "" when the dialog returns
    ''' False, for example on cancel.
    ''' </summary>
    Private Function g_getfilename(ByVal lnghwnd As Long, ByVal strfilter As String, ByVal strdefdir As String) As String

        Dim ret As Long
        Dim tmpstr As String
        Dim tmppos As Long
        Dim defstr As OpenFileName
        With defstr
            .istructsize = Len(defstr)
            .hwndowner = lnghwnd
            .lpstrfilter = strfilter
            .nfilterindex = 1
            ' A 256-character NUL-filled buffer receives the selected path. nmaxfile tells the
            ' dialog its size, and the answer is read up to the first NUL.
            .lpstrfile = New String(Chr(0), 256)
            .nmaxfile = 256
            .lpstrfiletitle = New String(Chr(0), 256)
            .nmaxfiletitle = 256
            .lpstrinitialdir = strdefdir
            .lpstrtitle = "変更"
            .flags = 530436

            ret = getopenfilename(defstr)
            If ret = 0 Then
                g_getfilename = ""
            Else
                tmpstr = .lpstrfile
                tmppos = InStr(.lpstrfile, vbNullChar)
                g_getfilename = Left(tmpstr, tmppos - 1)
            End If
        End With
    End Function

    ''' <summary>
    ''' Splits a full path at its last "\": "C:\a\b.xls" gives strpath "C:\a\" and strFileName
    ''' "b.xls". A path without "\" gives an empty strpath and the whole text as the file name. The
    ''' ByRef strpath hides the class field of the same name, so the field is not changed here.
    ''' </summary>
    Private Function g_getpathname(ByVal strfullpath As String, ByRef strpath As String, ByRef strFileName As String) As String
        Dim startpos As Integer
        Dim tmppos As Integer
        Dim nextpos As Integer
        Dim filncode As Integer
        Dim dirdlmchar As Integer
        Dim endfilenamepos As Integer

        startpos = 1
        tmppos = 1
        dirdlmchar = 999
        ' The search for the last "\" starts at the first character.
        nextpos = 1
        filncode = 1

        ' Each hit moves filncode just past that "\". When InStr finds no more, filncode points at
        ' the first character of the file name.
        Do While nextpos <> 0
            nextpos = InStr(filncode, strfullpath, "\")
            If nextpos <> 0 Then
                filncode = nextpos + 1
            End If
        Loop
        endfilenamepos = filncode
        strpath = Mid(strfullpath, startpos, endfilenamepos - startpos)
        startpos = endfilenamepos
        endfilenamepos = Len(strfullpath)
        strFileName = Mid(strfullpath, startpos, (endfilenamepos - startpos) + 1)
        g_getpathname = True

    End Function


    ''' <summary>
    ''' Rebuilds G_Path from strpath. On success, G_Path(1) is the start folder, followed by every
    ''' nested subfolder when SubFolderSearchFlg is set, each with a trailing "\". If Dir finds
    ''' nothing, the function returns False with no message. Any runtime error jumps to err_exit.
    ''' </summary>
    Private Function g_getpath(ByVal strpath As String) As Boolean
        On Error GoTo err_exit

        Dim i As Long

        Dim tmpstr(0) As String
        Dim tmppath(0) As String
        Dim tmplastpos As Long
        Dim lastpos As Long
        Dim tmpsubfolder As Object
        Dim getpfolder As Boolean
        Dim subfolla As Object

        ReDim G_Path(0)
        If Right(strpath, 1) <> "\" Then
            strpath = strpath & "\"
        End If
        If Dir(strpath, FileAttribute.Directory) = "" Then
            Exit Function
        End If
        getpfolder = True

        tmplastpos = 1
        ReDim Preserve tmpstr(1)
        tmpstr(1) = strpath
        If SubFolderSearchFlg = False Then
            GoTo SKIPSUBFOLDERSEARCH
        End If
        '一旦検索するフォルダをすべて、取り込む。
        Dim fobj As Object = CreateObject("Scripting.FileSystemObject")
        ' Breadth-wise expansion. Each round, every unmarked path is replaced by its
        ' "@Root@"-marked self followed by its direct subfolders, still unmarked, while entries
        ' already marked are carried over. Rounds repeat until no folder added a subfolder. For
        ' example, d\ holding x\ holding y\ gives [@Root@d\, x\], then [@Root@d\, @Root@x\, y\],
        ' then all marked.
        Do While getpfolder = True
            getpfolder = False
            lastpos = 0

            For i = 1 To UBound(tmpstr)
                '@Root@はルートフォルダーの印。
                If Left(tmpstr(i), 6) <> "@Root@" Then

                    tmpsubfolder = fobj.getfolder(tmpstr(i))
                    '下位フォルダーができた場合、検索対象は拡張する
                    lastpos = lastpos + 1
                    ReDim Preserve tmppath(lastpos)
                    tmppath(lastpos) = "@Root@" & G_SetEn(tmpstr(i))
                    If tmpsubfolder.subfolders.Count > 0 Then
                        For Each subfolla In tmpsubfolder.subfolders
                            lastpos = lastpos + 1
                            ReDim Preserve tmppath(lastpos)
                            tmppath(lastpos) = G_SetEn(subfolla.Path)
                            getpfolder = True
                        Next
                    End If

                Else
                    lastpos = lastpos + 1
                    ReDim Preserve tmppath(lastpos)
                    tmppath(lastpos) = tmpstr(i)
                End If

            Next

            tmplastpos = lastpos
            ' ReDim without Preserve clears tmpstr before the new round's list is copied in from
            ' tmppath.
            ReDim tmpstr(tmplastpos)
            For i = 1 To tmplastpos
                tmpstr(i) = tmppath(i)
            Next
        Loop
SKIPSUBFOLDERSEARCH:
        For i = 1 To UBound(tmpstr)
            ReDim Preserve G_Path(i)

            ' Strips the six-character "@Root@" marker. Without subfolder search, the single start
            ' folder is unmarked and copied as it is.
            If Left(tmpstr(i), 6) = "@Root@" Then
                G_Path(i) = Mid(tmpstr(i), 7)
            Else
                G_Path(i) = tmpstr(i)
            End If
        Next
        Return True
' Reached only through On Error, because the success path returns before this label.
err_exit:

        If MSGBOX_Flg Then MsgBox("指定フォルダが存在しません。",, "提示:")
        Return False
    End Function

    ''' <summary>
    ''' Appends "\" unless the path already ends with one, so stored folders can be joined directly
    ''' with file names.
    ''' </summary>
    Private Function G_SetEn(ByVal strpath As String) As String
        If Right(strpath, 1) <> "\" Then
            G_SetEn = strpath & "\"
        Else
            G_SetEn = strpath
        End If
    End Function
End Class
