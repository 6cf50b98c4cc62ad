' Collects workbook files from chosen folders, asks the user for files or folders through Excel's
' dialogs, and checks whether files and folders exist even when their paths are too long, by
' mapping a temporary network drive. g_getproject fills the parallel G_ProjectName and
' G_Projectpath arrays, filtering each name through G_MCheckSelectName. For long paths, FileExists
' and folderexists call getshortestpath, which swaps a mapped prefix for its drive letter or maps
' a temporary drive through Createdrive and removedrive, and then walk to the target with ChDir,
' so they change the current drive and directory. The daTemp fields and daNwDrives are shared by
' the drive routines, and slList with size is shared by addlistcsv, getelement and
' getnextdirindex; daFsObject, daNwObject and daNwDrives must already hold live objects before any
' drive routine runs. Option Compare Text makes Like and InStr without an explicit mode compare
' case-insensitively.
Option Compare Text

Imports System.Runtime.InteropServices

Imports Excel = Microsoft.Office.Interop.Excel
Imports Office = Microsoft.Office.Core

Partial Public Class ExcelGreperTools

#Region "定数"
	Private Const ofn_shoehelp = &H10
	Private Const vbRed = &HFF
#End Region

#Region "変数"

	''' <summary>
	''' G_ProjectName and G_Projectpath are parallel and 1-based: entry i is a file name and the
	''' folder it was found in, slot 0 is never filled, and G_Projectcount is their upper bound.
	''' </summary>
	Private G_ProjectName() As String	'現在チェック中の現在のファイル名
	Private G_Projectpath() As String	'現在チェック中の迄のフォルダーパス
	Private G_Projectcount As Long		'G_ProjectName,G_ProjectPath個数
	''' <summary>
	''' Like patterns read from index 1; an upper bound of 0 means no filter, so every file is
	''' accepted.
	''' </summary>
	Private G_SelectofFileName() As String	'取得対象のエクセルファイル名

	'DriveAccess.cls
	'ファイルシステムオブジェクト
	Private daFsObject As Object
	'ネットワークオブジェクト
	Private daNwObject As Object
	'ネットワークドライブコレクション
	Private daNwDrives As Object
	'一時ドライブ接続状態
	Private daTempDriveConnected As Boolean
	'一時ドライブドライブ文字
	Private daTempDriveChar As String
	'一時ドライブのルートディレクトリパス
	Private daTempDrivePath As String
	'パスの長さ制限
	Private daPathLimitSize As Long
	''' <summary>
	''' daPathLimitLength is compared with Len of a path, daPathLimitSize with lenashulf of it and
	''' also used as the cut length for midashulf in getshortestpath.
	''' </summary>
	Private daPathLimitLength As Long
	'エラーメッセージ
	Private daErrorMsg As String

	'StringListNV.cls
	'データリスト(ベース)
	Private slArray() As String
	'データリストのデータ個数
	Private slArraySize As Long
	'データリストの要素数
	Private slElementsize As Long
	'要素が既にトリムされているか判定するフラグ
	Private slWithTrim As Boolean
	''' <summary>
	''' Element count of slList, set by addlistcsv and briefly replaced inside getnextdirindex.
	''' </summary>
	Private size As Long
	'区切った要素
	Private slList() As String

	'ライセンス
	Private versionType As String
	Private selectLicenseFileFullPath As String
	Private selectLicenseFileName As String
	Private Init_Flg As Boolean
	Private G_PassWord As String

	'検索条件
	Private ResultSheet As Excel.Worksheet
	Private ResultSheetNum As Long
	Private ToolBookname As String
	Private ToolSheetName As String
	Private SheetNoWK As String
	Private Gyou_From As Long
	Private Gyou_To As Long
	Private TextSelectFlg As Boolean
	Private ChartSelectFlg As Boolean
	Private RegularExpressionFlg As Boolean
	Private upperLowerFlg As Boolean
	Private wideNarrowFlg As Boolean
	Private Key_Table() As String
	Private RegKey_table() As Object
	Private FlgNotsearch As Boolean
	Private DocBook As Excel.Workbook
	Private DocSheet As Excel.Worksheet
#End Region

#Region "機能"
	''' <summary>
	''' Returns False without scanning when G_Path holds no folder (upper bound 0) or when any
	''' folder or file fails; only the files directly inside each G_Path(1..n) folder are listed,
	''' not subfolders. Example: G_Path(1)="C:\a" holding x.xlsx and y.txt with pattern "*.xls*"
	''' gives G_Projectcount=1, G_ProjectName(1)="x.xlsx", G_Projectpath(1)="C:\a".
	''' </summary>
	Private Function g_getproject() As Boolean
		Dim lngIndex As Long
		Dim f As Object
		On Error GoTo err
		Dim FSO As Object
		Dim e As Object

		If UBound(G_Path) <> 0 Then
			' Reset first so a second call does not append to the previous result.
			G_Projectcount = 0
			ReDim G_ProjectName(0)
			ReDim G_Projectpath(0)

			FSO = CreateObject("Scripting.FileSystemObject")

			For lngIndex = 1 To UBound(G_Path)
				e = FSO.getfolder(G_Path(lngIndex))
				For Each f In e.Files
					If G_MCheckSelectName(f.Name) Then
						G_Projectcount = G_Projectcount + 1
						' Both arrays grow by one slot per match so their indexes stay aligned.
						ReDim Preserve G_ProjectName(0 To G_Projectcount)
						ReDim Preserve G_Projectpath(0 To G_Projectcount)
						G_ProjectName(G_Projectcount) = f.Name
						G_Projectpath(G_Projectcount) = G_Path(lngIndex)
					End If
				Next f
			Next

			Return True
		End If
		Return False
' On failure the entries gathered so far stay in the arrays; the message is shown only when
' MSGBOX_Flg is set.
err:
		If MSGBOX_Flg = True Then
			MsgBox("EXCELファイルの読み込みが失敗しました。" & vbLf & G_Path(lngIndex) & f.Name, , "提示")
		End If
		Return False
	End Function

	''' <summary>
	''' Matches with Like under Option Compare Text, so "Book1.XLSX" Like "*.xlsx" is True. If
	''' G_SelectofFileName was never dimensioned, UBound raises and the handler returns False, so no
	''' file passes.
	''' </summary>
	Private Function G_MCheckSelectName(ByVal strfile As String) As Boolean
		Dim lngIndex As Long
		On Error GoTo err

		If UBound(G_SelectofFileName) = 0 Then
			Return True
		End If

		G_MCheckSelectName = False
		For lngIndex = 1 To UBound(G_SelectofFileName)
			If strfile Like G_SelectofFileName(lngIndex) Then
				G_MCheckSelectName = True
				Exit For
			End If
		Next

		If G_MCheckSelectName = False Then
			Return False
		End If

		Return True
err:
		Return False
	End Function

	''' <summary>
	''' Filters are cleared so every file type is listed; returns the one chosen path, or "" when
	''' the dialog is cancelled or more than one file is selected (after a warning).
	''' </summary>
	Private Function getonefilepath(ByVal strtitle As String, Optional ByVal strInitialFileName As String = "") As String
		Dim fd As Office.FileDialog
		Dim strReturn As String = ""
		Dim varItem As Object

		fd = appExcel.FileDialog(Microsoft.Office.Core.MsoFileDialogType.msoFileDialogFilePicker)
		With fd
			.Title = strtitle
			.InitialFileName = strInitialFileName
			.Filters.Clear()

			If .Show = True Then
				For Each varItem In .SelectedItems
					If strReturn = "" Then
						strReturn = varItem
					Else
						MsgBox("一つファイルだけを選択してください。", , "提示")
						strReturn = ""
						Exit For
					End If
				Next
			End If
		End With
		fd = Nothing
		Return strReturn
	End Function

	''' <summary>
	''' With withCheckMsg each selected folder must be confirmed with OK; Cancel leaves the loop
	''' before assigning, so the result stays "" unless an earlier folder was confirmed.
	''' </summary>
	Private Function GetFolderPath(ByVal strtitle As String, Optional ByVal withCheckMsg As Boolean = True) As String
		Dim fd As Office.FileDialog
		Dim strcheck As String = ""
		Dim varItem As Object

		fd = appExcel.FileDialog(Microsoft.Office.Core.MsoFileDialogType.msoFileDialogFolderPicker)
		With fd
			.Title = strtitle
			.InitialFileName = ""
			.Filters.Clear()

			If .Show = True Then
				For Each varItem In .SelectedItems
					If withCheckMsg = True Then
						If MsgBox("パス： " & varItem, MsgBoxStyle.OkCancel) <> vbOK Then
							Exit For
						End If
					End If
					strcheck = varItem
				Next
			End If
		End With
		fd = Nothing
		Return strcheck
	End Function

	''' <summary>
	''' Paths of 100 or more characters become the first 30, "..." and the last 70, so a
	''' 150-character path shows as 103 characters.
	''' </summary>
	Private Function GetDisplayPath(ByVal tgtPath As String) As String
		Dim strReturn As String
		Dim pathLen As Long = Len(tgtPath)
		If pathLen < 100 Then
			strReturn = tgtPath
		Else
			strReturn = Left(tgtPath, 30) & "..." & Right(tgtPath, 70)
		End If
		Return strReturn
	End Function

	'一時ドライブの接続
	Private Function Createdrive(ByVal tgtPath As String, Optional ByVal chardrive As String = "") As Boolean
		' Every failure leaves through Exit Function, so the Boolean result is False and
		' daErrorMsg holds the reason.
		daErrorMsg = ""

		'連動済みなら上書き不可
		If daTempDriveConnected = True Then
			daErrorMsg = "一時ドライブが接続失敗しました。（既に接続しています）"
			Exit Function
		End If

		'ドライブ文字が未定義なら未使用の文字を割り当てる
		If Trim(chardrive) = "" Then
			chardrive = daTempDriveChar
			If Trim(chardrive) = "" Then
				Dim iIndex As Long
				For iIndex = 10 To Len("ABCDEFGHIJKLMNOPQRSTUVWXYZ")
					chardrive = Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", iIndex, 1)
					If Not IsExistsDrive(chardrive) Then Exit For
					If iIndex = Len("ABCDEFGHIJKLMNOPQRSTUVWXYZ") Then
						daErrorMsg = "一時ドライブが接続失敗しました。（" & Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", 10) & "以降のドライブ文字が全て使用済みです。"
						Exit Function
					End If
				Next
			End If
		ElseIf IsExistsDrive(chardrive) Then
			daErrorMsg = "一時ドライブが接続失敗しました。（" & chardrive & "ドライブが使用済みです。）"
			Exit Function
		End If

		' Turns a mapped drive path back into its UNC form, so "Z:\x" with Z mapped to
		' "\\srv\share" becomes "\\srv\share\x" and passes the UNC check below.
		tgtPath = GetcompletePath(tgtPath)
		'固定ドライブへの接続は不可
		If Left(tgtPath, 2) <> "\\" Then
			daErrorMsg = "一時ドライブが接続失敗しました。（" & tgtPath & "固定ドライブのため、接続できません。）"
			Exit Function
		End If

		'パスの長さが制限以上の場合も接続不可
		If Len(tgtPath) >= 255 Then
			daErrorMsg = "一時ドライブが接続失敗しました。（" & tgtPath & "256文字以上のため、接続できません。）"
			Exit Function
		End If
		If Not daFsObject.folderexists(tgtPath) Then
			daErrorMsg = "一時ドライブが接続失敗しました。（" & tgtPath & "が存在しません。）"
			Exit Function
		End If
		'ドライブの接続
		daNwObject.mapnetworkdrive(getdrivechar(chardrive), tgtPath)
		'ネットワークドライブの更新
		daNwDrives = daNwObject.EnumNetworkDrives()
		'一時ドライブ接続
		daTempDriveConnected = True
		' Stored with its colon, for example "J:", which getshortestpath substitutes for
		' daTempDrivePath.
		daTempDriveChar = getdrivechar(chardrive)
		daTempDrivePath = tgtPath
		Return True
	End Function

	'一時ドライブの切断
	Private Function removedrive(Optional ByVal chardrive As String = "") As String
		daErrorMsg = ""

		'未接続なら上書き不可
		If daTempDriveConnected = False Then
			daErrorMsg = "一時ドライブが接続失敗しました。（未接続です。）"
			Exit Function
		End If
		'引数省略時には、現在利用中の一時ドライブの文字になる
		If Trim(chardrive) = "" Then
			chardrive = daTempDriveChar
		End If

		If Not IsExistsDrive(chardrive) Then
			daErrorMsg = "一時ドライブが接続失敗しました。（" & chardrive & "ドライブが未接続です。）"
			Exit Function
		End If

		' Makes C: the current drive so the temporary drive, which FileExists and folderexists may
		' have made current through ChDrive and ChDir, is not current when it is removed.
		ChDrive("c:")
		Dir(".\DummyFile")
		'ドライブの切断
		daNwObject.RemoveNetworkDrive(getdrivechar(chardrive))
		'ネットワークドライブの更新
		daNwDrives = daNwObject.EnumNetworkDrives()
		'一時ドライブ切断
		daTempDriveConnected = False
		daTempDriveChar = ""
		daTempDrivePath = ""
		Return True
	End Function

	'ドライブ変換可能なコレクション走査
	Private Function getshortestpath(ByVal basePath As String) As String
		daErrorMsg = ""

		Dim strDrive As String
		Dim acDrive As String
		Dim attachPath As String
		'初期値にオリジナルをセットする
		getshortestpath = basePath

		Dim lIndex As Long
		'ドライブネット
		For lIndex = 0 To daNwDrives.Count - 1 Step 2
			strDrive = daNwDrives.Item(lIndex)
			acDrive = daNwDrives.Item(lIndex + 1)
			If strDrive <> "" Then
				If InStr(1, basePath, acDrive) = 1 Then
					' Example: "\\srv\share\a\b.xlsx" with Z: mapped to "\\srv\share" gives
					' "Z:\a\b.xlsx".
					attachPath = basePath.Replace(acDrive, getdrivechar(strDrive))
					'ドライブ変換可能なコレクションの最後で最短のもの
					If Len(attachPath) < Len(getshortestpath) Then
						getshortestpath = attachPath
					End If
				End If
			End If
		Next lIndex

		If daPathLimitLength < Len(getshortestpath) Or daPathLimitSize < lenashulf(getshortestpath) Then
			'パス短縮
			Dim tempfullpath As String
			Dim ArrayPath As String
			Dim slashpos As Long

			tempfullpath = GetcompletePath(getshortestpath)
			ArrayPath = midashulf(tempfullpath, 1, daPathLimitSize)
			' Backs up to the last backslash inside the cut so the temporary drive is mapped to a
			' whole folder; with no folder part left the path cannot be shortened.
			slashpos = InStrRev(ArrayPath, "\", , vbTextCompare)
			If slashpos > 1 Then
				ArrayPath = Left(ArrayPath, slashpos - 1)
			Else
				Err.Raise(17, "DriveAccess.getshortestpath(短縮不可)")
			End If

			' Only one temporary drive exists at a time and Createdrive refuses while one is
			' connected, so the old one is removed before remapping.
			If daTempDriveConnected = True Then
				If removedrive() Then
					If Not Createdrive(ArrayPath) Then
						Err.Raise(17, "DriveAccess.getshortestpath(一時ドライブ接続失敗)")
					End If
				Else
					Err.Raise(17, "DriveAccess.getshortestpath(一時ドライブ切断失敗)")
				End If
			Else
				If Not Createdrive(ArrayPath) Then
					Err.Raise(17, "DriveAccess.getshortestpath(一時ドライブ接続失敗)")
				End If
			End If

			' Example: with "J:" mapped to "\\srv\share\long", "\\srv\share\long\f.xlsx" becomes
			' "J:\f.xlsx".
			getshortestpath = tempfullpath.Replace(daTempDrivePath, daTempDriveChar)

			If daPathLimitLength < Len(getshortestpath) Or daPathLimitSize < lenashulf(getshortestpath) Then
				Err.Raise(17, "DriveAccess.getshortestpath(短縮不可)")
			End If
		End If
	End Function

	'同等パス一覧から完全パスへ変換
	Private Function GetcompletePath(ByVal basePath As String) As String
		daErrorMsg = ""

		Dim strDrive As String
		Dim attachDrive As String

		Dim lIndex As Long
		'ドライブネット
		'初期値にオリジナルをセットする
		GetcompletePath = basePath
		For lIndex = 0 To daNwDrives.Count - 1 Step 2
			strDrive = daNwDrives.Item(lIndex)
			attachDrive = daNwDrives.Item(lIndex + 1)
			If strDrive <> "" Then
				'ドライブ文字があり、ドライブと一致する場合
				If InStr(1, basePath, strDrive) = 1 Then
					GetcompletePath = basePath.Replace(getdrivechar(strDrive), attachDrive)
					Exit For
				End If
			End If
		Next lIndex
	End Function

	''' <summary>
	''' A path ending in "\" returns False. Paths up to 255 characters in UNC form go straight to
	''' the file system object; longer ones are shortened and reached by changing directory, and any
	''' error there returns False.
	''' </summary>
	Private Function FileExists(ByVal tgtFilePath As String) As Boolean
		daErrorMsg = ""
		If Right(tgtFilePath, 1) = "\" Then Exit Function

		Dim strFirstDir As String
		Dim rIndex As Long
		Dim tgtName As String
		Dim tempFilePath As String

		tempFilePath = GetcompletePath(tgtFilePath)
		'パス長セーフフォルダー
		If Len(tempFilePath) <= 255 Then Return daFsObject.FileExists(tempFilePath)
		'パスが長い場合短縮
		On Error GoTo err

		tgtFilePath = getshortestpath(tgtFilePath)
		' Splitting "\\srv\share\a\b.xlsx" gives "", "", "srv", "share", "a", "b.xlsx", so the
		' server is element 2; "J:\a\b.xlsx" gives "J:", "a", "b.xlsx" with the drive as element
		' 0.
		Call addlistcsv(tgtFilePath, False, "\", 0)

		If Left(tgtFilePath, 2) = "\\" Then
			'サーバをカレントとする
			strFirstDir = "\\" & getelement(2)
			ChDir(strFirstDir)
			rIndex = 2
		Else
			'ドライブ変更
			strFirstDir = Left(getelement(0), 1)
			ChDrive(strFirstDir)
			'ドライブをカレントとする
			rIndex = 0
			' Stored as "J:" so the Replace below turns "J:\a\b.xlsx" into the relative
			' ".\a\b.xlsx".
			strFirstDir = getdrivechar(strFirstDir)
		End If

		Dim aIndex As Long
		aIndex = getnextdirindex(rIndex)
		'親ディレクトリでのファイル判定
		If aIndex = rIndex + 1 Then
			Dim fe As String
			fe = tgtFilePath.Replace(strFirstDir, ".")
			If daFsObject.FileExists(fe) Then Return True
		End If

		Dim tempDir As String
		' Stops before size - 1 because the last element is the file name, not a folder; a failing
		' ChDir jumps to the handler.
		While (aIndex < size - 1)
			tempDir = getelement(aIndex)
			If tempDir <> "" Then
				strFirstDir = strFirstDir & "\" & tempDir
				ChDir(tempDir)
			End If
			aIndex = aIndex + 1
		End While

		tgtName = getelement(size - 1)
		'キャッシングを避けるため直接カレントディレクトリを検索
		Dim strVFName As String
		Dim bRet As Boolean

		' Lists names in the current directory and compares them case-insensitively, instead of
		' asking the file system object about the full path.
		strVFName = Dir(".\*")
		Do While strVFName <> ""
			If StrComp(tgtName, strVFName, vbTextCompare) = 0 Then
				bRet = True
				Exit Do
			End If
			strVFName = Dir()
		Loop

		Return bRet
err:
		Return False
	End Function

	''' <summary>
	''' Splits CurDir, counts the leading elements it shares with the target, and moves the current
	''' directory to that shared point. Example: current "J:\a\b\c\d" (size 5, rootIndex 0, half 2)
	''' and target "J:\a\x\f" share up to index 1, so it goes to "\" and returns 1; target
	''' "J:\a\b\c\y\f" shares up to index 3, so one "..\" is taken and it returns 4, the next target
	''' element to enter.
	''' </summary>
	Private Function getnextdirindex(ByVal rootIndex As Long) As Long
		Dim curIndex As Long
		Dim lastIndex As Long
		Dim rtDir As String
		' The target's elements are kept while the current folder is split, and put back at the end.
		Dim tgtList() As String = slList
		Dim tgtSize As Long = size

		'現在のフォルダを基準とする
		rtDir = CurDir()
		addlistcsv(rtDir, False, "\", 0)

		'現在のディレクトリとターゲットとの共通長さ
		For curIndex = 0 To size - 1
			If tgtSize <= curIndex OrElse StrComp(tgtList(curIndex), getelement(curIndex), vbTextCompare) <> 0 Then
				Exit For
			End If
		Next

		' After the loop curIndex is the first mismatch (or size when all match), so one less is
		' the last shared element.
		curIndex -= 1
		'共通のディレクトリまで遷移
		If curIndex < size - 1 Then
			'共通の長さがルート長+ターゲット長の1/2より小さいとルートまで戻る
			Dim wv_half As Long
			' Assigning the division to a Long rounds it.
			wv_half = (size - 1 - rootIndex) / 2
			If curIndex <= rootIndex + wv_half Then
				ChDir("\")
				getnextdirindex = rootIndex + 1
			Else
				For lastIndex = size - 1 To curIndex + 1 Step -1
					ChDir("..\")
				Next
				getnextdirindex = curIndex + 1
			End If
		Else
			getnextdirindex = curIndex + 1
		End If
		' Restores the target's elements so the caller's getelement calls read the target again.
		slList = tgtList
		size = tgtSize
	End Function

	'フォルダの存在チェック
	Private Function folderexists(ByVal tgtFolderpath As String) As Boolean
		daErrorMsg = ""

		Dim strFirstDir As String
		Dim rIndex As Long
		Dim tempDir As String
		Dim tempFolderPath As String
		tempFolderPath = GetcompletePath(tgtFolderpath)
		'パス長セーフフォルダー
		If Len(tempFolderPath) <= 255 Then Return daFsObject.folderexists(tempFolderPath)
		'パスが長い場合短縮
		On Error GoTo err

		tgtFolderpath = getshortestpath(tgtFolderpath)
		Call addlistcsv(tgtFolderpath, False, "\", 0)

		If Left(tgtFolderpath, 2) = "\\" Then
			'サーバをカレントとする
			strFirstDir = "\\" & getelement(2)
			ChDir(strFirstDir)
			rIndex = 2
		Else
			'ドライブ変更
			strFirstDir = Left(getelement(0), 1)
			ChDrive(strFirstDir)
			'ドライブをカレントとする
			rIndex = 0
			strFirstDir = getdrivechar(strFirstDir)
		End If

		Dim aIndex As Long
		aIndex = getnextdirindex(rIndex)
		'親ディレクトリでのフォルダ判定
		If aIndex = rIndex + 1 Then
			Dim fe As String
			fe = tgtFolderpath.Replace(strFirstDir, ".")
			If daFsObject.folderexists(fe) Then Return True
		End If

		While (aIndex < size)
			tempDir = getelement(aIndex)
			If tempDir <> "" Then
				strFirstDir = strFirstDir & "\" & tempDir
				ChDir(tempDir)
			End If
			aIndex = aIndex + 1
		End While

		Return True
err:
		Return False
	End Function

	''' <summary>
	''' Removes every colon and appends one, so "J" and "J:" both give "J:".
	''' </summary>
	Private Function getdrivechar(ByVal chardrive As String) As String
		chardrive = chardrive.Replace(":", "")
		chardrive = chardrive & ":"
		Return chardrive
	End Function

	'ドライブが存在するかを調べる
	Private Function IsExistsDrive(ByVal chardrive As String) As Boolean
		daErrorMsg = ""

		Return daFsObject.driveexists(getdrivechar(chardrive))
	End Function

	''' <summary>
	''' Trims the elements already stored and sets slWithTrim so AddElement trims later ones too.
	''' </summary>
	Private Sub setDataWithTrim()
		Dim lngIndex As Long
		If 0 < slElementsize Then
			'先頭と末尾のスペースをカット
			For lngIndex = 0 To slElementsize - 1
				slArray(lngIndex) = Trim(slArray(lngIndex))
			Next
		End If
		slWithTrim = True
	End Sub

	Private Sub AddElement(ByVal newelement As String)
		'スペースが埋まってしまうとデータ個数分拡張
		If slElementsize = slArraySize Then
			slArraySize = slArraySize * 2
			ReDim Preserve slArray(0 To slArraySize)
		End If
		'先頭と末尾のスペースをカットするフラグにより
		If slWithTrim Then
			newelement = Trim(newelement)
		End If
		slArray(slElementsize) = newelement

		'要素を追加する
		slElementsize = slElementsize + 1
	End Sub

	''' <summary>
	''' Copies the current split elements from slList into slArray.
	''' </summary>
	Private Sub addlist()
		Dim lIndex As Long

		For lIndex = 0 To size - 1
			AddElement(getelement(lIndex))
		Next lIndex
	End Sub

	''' <summary>
	''' Splits strCsv at strDelimiter into at most lngLimit elements (0: all of them), trimmed when
	''' withTrim is set; size holds their count.
	''' </summary>
	Private Sub addlistcsv(ByVal strCsv As String, ByVal withTrim As Boolean, ByVal strDelimiter As String, ByVal lngLimit As Long)
		' A limit of -1 means no limit; with a limit the last element keeps the rest, so "a\b\c"
		' with 2 gives "a" and "b\c".
		slList = Split(strCsv, strDelimiter, If(lngLimit = 0, -1, lngLimit))
		If withTrim Then
			slList = slList.Select(Function(strElement) Trim(strElement)).ToArray()
		End If
		size = UBound(slList) + 1
	End Sub

	''' <summary>
	''' No bounds check: an index at or beyond size raises, which the callers' handlers turn into
	''' False.
	''' </summary>
	Private Function getelement(ByVal lngIndex As Long) As String
		Return slList(lngIndex)
	End Function
#End Region
End Class
