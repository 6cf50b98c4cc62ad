' Stand-in for Microsoft Excel (Microsoft.Office.Interop.Excel): Excel is the host program and
' can't run here. Books are held in memory: Workbooks.Open reads a real file with ExcelDataReader
' (sheets, hidden sheets, values, merged cells) and Workbook.Save writes values back with NPOI.
' It holds no drawing objects or comments, so Shapes and Comments are always empty. Only the
' members that ExcelGreper calls are here.
Imports System.IO
Imports ExcelDataReader
Imports NPOI.SS.UserModel

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlDirection
        xlDown = -4121
        xlToLeft = -4159
        xlToRight = -4161
        xlUp = -4162
    End Enum

    Public Enum XlSheetVisibility
        xlSheetVisible = -1
        xlSheetHidden = 0
        xlSheetVeryHidden = 2
    End Enum

    Public Enum XlLineStyle
        xlContinuous = 1
    End Enum

    Public Enum XlPlacement
        xlMove = 2
    End Enum

    Public Enum Constants
        xlGeneral = 1
        xlSolid = 1
        xlBottom = -4107
        xlContext = -5002
    End Enum

    Public Class Application
        Friend Active As Workbook

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        Public ReadOnly Property Workbooks As Workbooks
        Public Property ScreenUpdating As Boolean = True
        Public Property DisplayAlerts As Boolean = True
        Public Property StatusBar As Object = False
        Public Property CutCopyMode As Object = False
        Public Property Visible As Boolean

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return Active
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return Active.ActiveSheet
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return Active.Window
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return Active.Worksheets
            End Get
        End Property

        Public ReadOnly Property FileDialog(fileDialogType As Global.Microsoft.Office.Core.MsoFileDialogType) As Global.Microsoft.Office.Core.FileDialog
            Get
                Return New Global.Microsoft.Office.Core.FileDialog(fileDialogType)
            End Get
        End Property

        Public Function Intersect(Arg1 As Range, Arg2 As Range) As Range
            ' The sheets are not compared: the result always lies on Arg1's sheet, where Excel
            ' raises an error for ranges on two different sheets.
            Dim r1 = Math.Max(Arg1.R1, Arg2.R1), c1 = Math.Max(Arg1.C1, Arg2.C1)
            Dim r2 = Math.Min(Arg1.R2, Arg2.R2), c2 = Math.Min(Arg1.C2, Arg2.C2)
            If r1 > r2 OrElse c1 > c2 Then Return Nothing
            Return New Range(Arg1.Sheet, r1, c1, r2, c2)
        End Function
    End Class

    Public Class Window
        Public Property FreezePanes As Boolean
    End Class

    Public Class Workbooks
        Private ReadOnly App As Application
        Friend ReadOnly Books As New List(Of Workbook)

        Friend Sub New(app As Application)
            Me.App = app
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                ' A number is turned into text and matched against book names, so Workbooks(1)
                ' finds no book here, where Excel also takes a position; a name that matches no
                ' book makes First throw InvalidOperationException, where Excel raises "Subscript
                ' out of range".
                Return Books.First(Function(b) String.Equals(b.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        ''' <summary>Reads the file; a password that does not open it raises an error, as in Excel.</summary>
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing,
                             Optional Format As Object = Nothing, Optional Password As Object = Nothing) As Workbook
            ' UpdateLinks, ReadOnly and Format are ignored, so a book opened read-only can still
            ' be saved over, and the first sheet is always made active, where Excel opens on the
            ' sheet that was active when the book was saved.
            Dim book As New Workbook(App, Filename)
            Using stream = File.OpenRead(Filename)
                Using reader = ExcelReaderFactory.CreateReader(stream, New ExcelReaderConfiguration With {.Password = CStr(Password)})
                    Do
                        Dim sheet As New Worksheet(book, reader.Name)
                        sheet.Visible = If(reader.VisibleState = "visible", XlSheetVisibility.xlSheetVisible,
                                           If(reader.VisibleState = "hidden", XlSheetVisibility.xlSheetHidden, XlSheetVisibility.xlSheetVeryHidden))
                        Dim row = 0
                        While reader.Read()
                            row += 1
                            For col = 0 To reader.FieldCount - 1
                                If reader.GetValue(col) IsNot Nothing Then sheet.GetCell(row, col + 1, True).Value = reader.GetValue(col)
                            Next
                        End While
                        For Each merged In If(reader.MergeCells, Array.Empty(Of CellRange)())
                            sheet.Merges.Add(New Range(sheet, merged.FromRow + 1, merged.FromColumn + 1, merged.ToRow + 1, merged.ToColumn + 1))
                        Next
                        book.SheetList.Add(sheet)
                    Loop While reader.NextResult()
                End Using
            End Using
            book.ActiveSheet = book.SheetList(0)
            Books.Add(book)
            App.Active = book
            Return book
        End Function
    End Class

    Public Class Workbook
        Friend ReadOnly App As Application
        Friend ReadOnly SheetList As New List(Of Worksheet)
        Friend ReadOnly Window As New Window()
        Friend ActiveSheet As Worksheet
        Friend ReadOnly FullName As String

        Friend Sub New(app As Application, fullName As String)
            Me.App = app
            Me.FullName = fullName
        End Sub

        ''' <summary>Excel takes "\" as the separator, so "/data/dir\Book.xlsx" is named "Book.xlsx" in "/data/dir".</summary>
        Public ReadOnly Property Name As String
            Get
                Return FullName.Substring(FullName.LastIndexOfAny({"\"c, "/"c}) + 1)
            End Get
        End Property

        Public ReadOnly Property Path As String
            Get
                Return FullName.Substring(0, Math.Max(FullName.LastIndexOfAny({"\"c, "/"c}), 0))
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets(Me)
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return New Sheets(Me)
            End Get
        End Property

        Public Sub Activate()
            App.Active = Me
        End Sub

        ''' <summary>Protection is not enforced by the stand-in.</summary>
        Public Sub Protect(Optional Password As Object = Nothing)
        End Sub

        Public Sub Unprotect(Optional Password As Object = Nothing)
        End Sub

        ''' <summary>Closing returns to the book opened before this one.</summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing)
            ' When SaveChanges is omitted, the book is closed and its changes are dropped without
            ' asking, where Excel asks whether to save a changed book while DisplayAlerts is True.
            If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) Then Save()
            App.Workbooks.Books.Remove(Me)
            App.Active = App.Workbooks.Books.LastOrDefault()
        End Sub

        ''' <summary>Writes the sheets, their visibility and values back to the book's file.</summary>
        Public Sub Save()
            ' Only values are written: colours, borders, merges, hyperlinks, row heights and
            ' formulas are lost. Any name not ending in ".xlsx", such as ".xlsm", is written in
            ' the older binary ".xls" format, where Excel keeps the book's own format.
            Dim book As IWorkbook = If(Name.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase),
                                       New NPOI.XSSF.UserModel.XSSFWorkbook(), CType(New NPOI.HSSF.UserModel.HSSFWorkbook(), IWorkbook))
            For Each sheet In SheetList
                Dim target = book.CreateSheet(sheet.Name)
                If sheet.Visible <> XlSheetVisibility.xlSheetVisible Then
                    book.SetSheetHidden(book.GetSheetIndex(target), If(sheet.Visible = XlSheetVisibility.xlSheetHidden, SheetState.Hidden, SheetState.VeryHidden))
                End If
                For Each entry In sheet.CellMap
                    Dim row = If(target.GetRow(Worksheet.RowOf(entry.Key) - 1), target.CreateRow(Worksheet.RowOf(entry.Key) - 1))
                    Dim cell = row.CreateCell(Worksheet.ColumnOf(entry.Key) - 1)
                    Dim value = entry.Value.Value
                    If TypeOf value Is Double Then
                        cell.SetCellValue(CDbl(value))
                    ElseIf TypeOf value Is Boolean Then
                        cell.SetCellValue(CBool(value))
                    ElseIf TypeOf value Is Date Then
                        cell.SetCellValue(CDate(value))
                    ElseIf value IsNot Nothing Then
                        cell.SetCellValue(CStr(value))
                    End If
                Next
            Next
            Using stream = File.Create(FullName)
                book.Write(stream)
            End Using
        End Sub
    End Class

    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly Book As Workbook

        Friend Sub New(book As Workbook)
            Me.Book = book
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Book.SheetList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                If TypeOf Index Is String Then
                    Dim found = Book.SheetList.Find(Function(s) String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New IndexOutOfRangeException("Subscript out of range: " & CStr(Index))
                    Return found
                End If
                Return Book.SheetList(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Book.SheetList.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>An ActiveX control on a sheet: a toggle button or a check box.</summary>
    Public Class ActiveXControl
        Public Property Value As Boolean
        Public Property Caption As String = ""
        Public Property Visible As Boolean = True
    End Class

    Friend Class Cell
        Public Value As Object
        Public ColorIndex As Object
        Public Pattern As Object
        Public LineStyle As Object
        Public Link As Hyperlink
        Public Runs As New List(Of Integer())   ' start, length, colour of coloured characters

        Public Function Clone() As Cell
            Dim copy = CType(MemberwiseClone(), Cell)
            copy.Runs = New List(Of Integer())(Runs)
            Return copy
        End Function
    End Class

    Friend Class RowFormat
        Public Hidden As Boolean
        Public Height As Double = 15
        Public ColorIndex As Object
    End Class

    Public Class Worksheet
        Friend Const MaxRow As Integer = 1048576, MaxColumn As Integer = 16384
        Friend ReadOnly Parent As Workbook
        Friend CellMap As New Dictionary(Of Long, Cell)
        Friend RowMap As New Dictionary(Of Integer, RowFormat)
        Friend ReadOnly Merges As New List(Of Range)

        Friend Sub New(parent As Workbook, name As String)
            Me.Parent = parent
            Me.Name = name
        End Sub

        Friend Shared Function Key(row As Integer, column As Integer) As Long
            Return CLng(row) * 20000 + column
        End Function

        Friend Shared Function RowOf(cellKey As Long) As Integer
            Return CInt(cellKey \ 20000)
        End Function

        Friend Shared Function ColumnOf(cellKey As Long) As Integer
            Return CInt(cellKey Mod 20000)
        End Function

        Friend Function GetCell(row As Integer, column As Integer, create As Boolean) As Cell
            Dim found As Cell = Nothing
            If Not CellMap.TryGetValue(Key(row, column), found) AndAlso create Then
                found = New Cell()
                CellMap(Key(row, column)) = found
            End If
            Return found
        End Function

        Friend Function GetRow(row As Integer) As RowFormat
            If Not RowMap.ContainsKey(row) Then RowMap(row) = New RowFormat()
            Return RowMap(row)
        End Function

        Friend Function HasValue(row As Integer, column As Integer) As Boolean
            Dim found = GetCell(row, column, False)
            Return found IsNot Nothing AndAlso found.Value IsNot Nothing AndAlso CStr(found.Value.ToString()) <> ""
        End Function

        Public Property Name As String
        Public Property Visible As XlSheetVisibility = XlSheetVisibility.xlSheetVisible
        Public Property AutoFilterMode As Boolean

        Public ReadOnly Property ToggleButton As New ActiveXControl()
        Public ReadOnly Property cellSearch As New ActiveXControl()
        Public ReadOnly Property regularExpressSearch As New ActiveXControl()
        Public ReadOnly Property upperLowerDivide As New ActiveXControl()
        Public ReadOnly Property wideNarrowDivide As New ActiveXControl()
        Public ReadOnly Property subFolderSearch As New ActiveXControl()

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, MaxRow, MaxColumn)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Me, 1, 1, MaxRow, MaxColumn, "R"c)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, 1, 1, MaxRow, MaxColumn, "L"c)
            End Get
        End Property

        ''' <summary>The smallest block holding every cell that has a value or a format; A1 when none has.</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                If CellMap.Count = 0 Then Return New Range(Me, 1, 1, 1, 1)
                Return New Range(Me, CellMap.Keys.Min(AddressOf RowOf), CellMap.Keys.Min(AddressOf ColumnOf),
                                 CellMap.Keys.Max(AddressOf RowOf), CellMap.Keys.Max(AddressOf ColumnOf))
            End Get
        End Property

        Public ReadOnly Property Hyperlinks As Hyperlinks
            Get
                Return New Hyperlinks(Cells)
            End Get
        End Property

        Public ReadOnly Property Shapes As New Shapes()

        Public ReadOnly Property Comments As New Comments()

        ''' <summary>Takes an address such as "A1", "$A$1:E1" or "42:2021", or two corner cells.</summary>
        Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Dim first = If(TypeOf Cell1 Is Range, CType(Cell1, Range), Nothing)
            If first Is Nothing Then
                Dim corners = CStr(Cell1).Replace("$", "").Split(":"c).Select(AddressOf ParseCell).ToArray()
                first = New Range(Me, corners(0)(0), corners(0)(1), corners.Last()(2), corners.Last()(3))
            End If
            If Cell2 Is Nothing Then Return first
            Dim second = Range(Cell2)
            Return New Range(Me, Math.Min(first.R1, second.R1), Math.Min(first.C1, second.C1),
                             Math.Max(first.R2, second.R2), Math.Max(first.C2, second.C2))
        End Function

        ' A cell "B5" gives {5, 2, 5, 2}; a row "5" every column of it, a column "B" every row of it.
        Private Shared Function ParseCell(text As String) As Integer()
            Dim letters = New String(text.TakeWhile(AddressOf Char.IsLetter).ToArray()).ToUpperInvariant()
            Dim column = letters.Aggregate(0, Function(total, letter) total * 26 + AscW(letter) - 64)
            Dim digits = text.Substring(letters.Length)
            If digits = "" Then Return {1, column, MaxRow, column}
            If column = 0 Then Return {CInt(digits), 1, CInt(digits), MaxColumn}
            Return {CInt(digits), column, CInt(digits), column}
        End Function

        Public Sub Activate()
            Parent.ActiveSheet = Me
            Parent.Activate()
        End Sub

        Public Sub [Select]()
            Activate()
        End Sub

        ''' <summary>Protection is not enforced by the stand-in.</summary>
        Public Sub Protect(Optional Password As Object = Nothing, Optional DrawingObjects As Object = Nothing, Optional Contents As Object = Nothing,
                           Optional Scenarios As Object = Nothing, Optional AllowFormattingRows As Object = Nothing)
        End Sub

        Public Sub Unprotect(Optional Password As Object = Nothing)
        End Sub

        ''' <summary>Puts a copy of the sheet, named as Excel names it ("雛形 (2)"), before Before.</summary>
        Public Sub Copy(Optional Before As Object = Nothing)
            ' The copy is always named with " (2)", even when that name exists, where Excel counts
            ' on to " (3)". With no Before, it goes to the end of this book, where Excel puts it
            ' in a new book. The active sheet does not change, where Excel activates the copy.
            Dim copied As New Worksheet(Parent, Name & " (2)") With {.Visible = Visible}
            copied.CellMap = CellMap.ToDictionary(Function(entry) entry.Key, Function(entry) entry.Value.Clone())
            ' The RowFormat objects are shared with the original sheet, so hiding a row or setting
            ' its height on one sheet changes the other, unlike Excel, where the copy's rows are
            ' its own.
            copied.RowMap = New Dictionary(Of Integer, RowFormat)(RowMap)
            copied.Merges.AddRange(Merges.Select(Function(m) New Range(copied, m.R1, m.C1, m.R2, m.C2)))
            Parent.SheetList.Insert(If(Before Is Nothing, Parent.SheetList.Count, Parent.SheetList.IndexOf(CType(Before, Worksheet))), copied)
        End Sub

        Public Sub Delete()
            ' Removing the last sheet is allowed and leaves a book with none, where Excel refuses
            ' to delete the only visible sheet.
            Parent.SheetList.Remove(Me)
            If Parent.ActiveSheet Is Me Then Parent.ActiveSheet = Parent.SheetList.FirstOrDefault()
        End Sub

        ''' <summary>Pastes a copied drawing object; none is ever held, so there is nothing to paste.</summary>
        Public Sub Paste(Optional Destination As Object = Nothing)
        End Sub
    End Class

    Public Class Range
        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly R1, C1, R2, C2 As Integer
        Private ReadOnly Kind As Char   ' "C" cells, "R" rows, "L" columns: what Item and Count step over

        Friend Sub New(sheet As Worksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer, Optional kind As Char = "C"c)
            Me.Sheet = sheet
            Me.R1 = r1 : Me.C1 = c1 : Me.R2 = r2 : Me.C2 = c2
            Me.Kind = kind
        End Sub

        Private ReadOnly Property EntireRows As Boolean
            Get
                Return C1 = 1 AndAlso C2 = Worksheet.MaxColumn
            End Get
        End Property

        Private Iterator Function CellsIn(create As Boolean) As IEnumerable(Of Cell)
            For row As Integer = R1 To R2
                For column As Integer = C1 To C2
                    Dim found = Sheet.GetCell(row, column, create)
                    If found IsNot Nothing Then Yield found
                Next
            Next
        End Function

        ''' <summary>Cells(row, column) counts from this range's top-left cell; Rows(i) and Columns(i) give a row or a column; a text is an address.</summary>
        Default Public Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                If TypeOf RowIndex Is String Then Return Sheet.Range(RowIndex)
                Dim index = CInt(RowIndex)
                If ColumnIndex Is Nothing AndAlso Kind = "R"c Then Return New Range(Sheet, R1 + index - 1, C1, R1 + index - 1, C2)
                If ColumnIndex Is Nothing AndAlso Kind = "L"c Then Return New Range(Sheet, R1, C1 + index - 1, R2, C1 + index - 1)
                Dim column = CInt(ColumnIndex)
                Return New Range(Sheet, R1 + index - 1, C1 + column - 1, R1 + index - 1, C1 + column - 1)
            End Get
            Set(value As Object)
                CType(Item(RowIndex, ColumnIndex), Range).Value = value
            End Set
        End Property

        Public Property Value As Object
            Get
                ' Only the top-left cell is read, even for a block, where Excel gives a
                ' two-dimensional array of every cell's value.
                Dim found = Sheet.GetCell(R1, C1, False)
                Return If(found Is Nothing, Nothing, found.Value)
            End Get
            Set(newValue As Object)
                If TypeOf newValue Is Range Then newValue = CType(newValue, Range).Value
                If TypeOf newValue Is String AndAlso CStr(newValue) = "" Then newValue = Nothing
                For Each target In CellsIn(True)
                    target.Value = newValue
                Next
            End Set
        End Property

        ''' <summary>A cell where text is wanted gives its value, as Excel's default member does.</summary>
        Public Overrides Function ToString() As String
            Return Convert.ToString(Value)
        End Function

        Public ReadOnly Property Row As Integer
            Get
                Return R1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return C1
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet, R1, C1, R2, C2)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, R1, C1, R2, C2, "R"c)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, R1, C1, R2, C2, "L"c)
            End Get
        End Property

        Public ReadOnly Property Count As Long
            Get
                If Kind = "R"c Then Return R2 - R1 + 1
                If Kind = "L"c Then Return C2 - C1 + 1
                Return CLng(R2 - R1 + 1) * (C2 - C1 + 1)
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(Sheet, R1, 1, R2, Worksheet.MaxColumn, "R"c)
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Dim text = "$" & ColumnName(C1) & "$" & R1
                If R1 = R2 AndAlso C1 = C2 Then Return text
                Return text & ":$" & ColumnName(C2) & "$" & R2
            End Get
        End Property

        Private Shared Function ColumnName(column As Integer) As String
            Dim name = ""
            While column > 0
                name = ChrW(65 + (column - 1) Mod 26) & name
                column = (column - 1) \ 26
            End While
            Return name
        End Function

        ''' <summary>Moves as Ctrl and an arrow key do: to the end of a filled block, or to the next filled cell.</summary>
        Public Function [End](Direction As XlDirection) As Range
            Dim stepRow = If(Direction = XlDirection.xlUp, -1, If(Direction = XlDirection.xlDown, 1, 0))
            Dim stepColumn = If(Direction = XlDirection.xlToLeft, -1, If(Direction = XlDirection.xlToRight, 1, 0))
            Dim row = R1, column = C1
            Dim inside = Function(r As Integer, c As Integer) r >= 1 AndAlso r <= Worksheet.MaxRow AndAlso c >= 1 AndAlso c <= Worksheet.MaxColumn
            If inside(row + stepRow, column + stepColumn) AndAlso Sheet.HasValue(row, column) AndAlso Sheet.HasValue(row + stepRow, column + stepColumn) Then
                While inside(row + stepRow, column + stepColumn) AndAlso Sheet.HasValue(row + stepRow, column + stepColumn)
                    row += stepRow : column += stepColumn
                End While
            Else
                While inside(row + stepRow, column + stepColumn)
                    row += stepRow : column += stepColumn
                    If Sheet.HasValue(row, column) Then Exit While
                End While
            End If
            Return New Range(Sheet, row, column, row, column)
        End Function

        ''' <summary>Copies values and formats to Destination's top-left cell, in any book.</summary>
        Public Sub Copy(Optional Destination As Object = Nothing)
            ' With no Destination, target is Nothing and the first use of it throws, where Excel
            ' puts the range on the clipboard; merged areas are not copied either, unlike Excel.
            Dim target = CType(Destination, Range)
            Dim copies As New Dictionary(Of Long, Cell)
            For row As Integer = R1 To R2
                For column As Integer = C1 To C2
                    Dim found = Sheet.GetCell(row, column, False)
                    copies(Worksheet.Key(target.R1 + row - R1, target.C1 + column - C1)) = If(found Is Nothing, Nothing, found.Clone())
                Next
            Next
            For Each entry In copies
                If entry.Value Is Nothing Then target.Sheet.CellMap.Remove(entry.Key) Else target.Sheet.CellMap(entry.Key) = entry.Value
            Next
        End Sub

        ''' <summary>Deletes whole rows: what lies below moves up.</summary>
        Public Sub Delete()
            Dim removed = R2 - R1 + 1
            Sheet.CellMap = Sheet.CellMap.Where(Function(entry) Worksheet.RowOf(entry.Key) < R1 OrElse Worksheet.RowOf(entry.Key) > R2).
                ToDictionary(Function(entry) If(Worksheet.RowOf(entry.Key) > R2, entry.Key - CLng(removed) * 20000, entry.Key), Function(entry) entry.Value)
            Sheet.RowMap = Sheet.RowMap.Where(Function(entry) entry.Key < R1 OrElse entry.Key > R2).
                ToDictionary(Function(entry) If(entry.Key > R2, entry.Key - removed, entry.Key), Function(entry) entry.Value)
            ' Merges at or below the first deleted row are dropped, not moved up, where Excel
            ' moves merges below the deleted rows up with their cells.
            Sheet.Merges.RemoveAll(Function(m) m.R2 >= R1)
        End Sub

        Public Sub UnMerge()
            Sheet.Merges.RemoveAll(Function(m) m.R1 <= R2 AndAlso m.R2 >= R1 AndAlso m.C1 <= C2 AndAlso m.C2 >= C1)
        End Sub

        Public Property MergeCells As Object
            Get
                Return Sheet.Merges.Exists(Function(m) m.R1 <= R1 AndAlso m.R2 >= R2 AndAlso m.C1 <= C1 AndAlso m.C2 >= C2)
            End Get
            Set(merge As Object)
                UnMerge()
                If CBool(merge) Then Sheet.Merges.Add(Me)
            End Set
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Me)
            End Get
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Me)
            End Get
        End Property

        Public ReadOnly Property Hyperlinks As Hyperlinks
            Get
                Return New Hyperlinks(Me)
            End Get
        End Property

        Public Function Characters(Optional Start As Object = 1, Optional Length As Object = Nothing) As Characters
            Return New Characters(Sheet.GetCell(R1, C1, True), CInt(Start), CInt(If(Length, Integer.MaxValue)))
        End Function

        Public Sub AutoFilter(Optional Field As Object = Nothing)
            ' AutoFilter mode is always turned on, where Excel called with no arguments turns it
            ' off again when it is already on.
            Sheet.AutoFilterMode = True
        End Sub

        Public Sub [Select]()
            If Sheet.Parent.App.ActiveSheet IsNot Sheet Then Throw New InvalidOperationException("Select method of Range class failed")
        End Sub

        ''' <summary>There are no comments to clear: comments are not held.</summary>
        Public Sub ClearComments()
        End Sub

        Public Property Hidden As Boolean
            Get
                Return Sheet.GetRow(R1).Hidden
            End Get
            Set(hide As Boolean)
                For row As Integer = R1 To R2
                    Sheet.GetRow(row).Hidden = hide
                Next
            End Set
        End Property

        Public Property RowHeight As Object
            Get
                Return Sheet.GetRow(R1).Height
            End Get
            Set(height As Object)
                For row As Integer = R1 To R2
                    Sheet.GetRow(row).Height = CDbl(height)
                Next
            End Set
        End Property

        Public ReadOnly Property Top As Double
            Get
                ' Hidden rows still count at full height, where Excel gives them no height.
                Return (R1 - 1) * 15 + Sheet.RowMap.Where(Function(entry) entry.Key < R1).Sum(Function(entry) entry.Value.Height - 15)
            End Get
        End Property

        Public ReadOnly Property Left As Double
            Get
                ' Every column counts as 48 points, where Excel adds up the real column widths.
                Return (C1 - 1) * 48
            End Get
        End Property

        ''' <summary>
        ''' These are held on this Range object alone, and every Range is built anew, so a value set
        ''' here is gone when the same cells are asked for again, unlike Excel, which keeps it on
        ''' the cells.
        ''' </summary>
        Public Property HorizontalAlignment As Object
        Public Property VerticalAlignment As Object
        Public Property WrapText As Object
        Public Property Orientation As Object
        Public Property AddIndent As Object
        Public Property IndentLevel As Object
        Public Property ShrinkToFit As Object
        Public Property ReadingOrder As Object

        Friend Sub SetColorIndex(colour As Object)
            If EntireRows Then
                For row As Integer = R1 To R2
                    Sheet.GetRow(row).ColorIndex = colour
                Next
            Else
                For Each target In CellsIn(True)
                    target.ColorIndex = colour
                Next
            End If
        End Sub

        Friend Function GetColorIndex() As Object
            Dim found = Sheet.GetCell(R1, C1, False)
            Return If(found?.ColorIndex, Sheet.GetRow(R1).ColorIndex)
        End Function

        Friend Sub SetCells(change As Action(Of Cell))
            For Each target In CellsIn(True)
                change(target)
            Next
        End Sub
    End Class

    Public Class Interior
        Private ReadOnly Area As Range

        Friend Sub New(area As Range)
            Me.Area = area
        End Sub

        Public Property ColorIndex As Object
            Get
                ' A cell with no colour gives Nothing here, where Excel gives xlColorIndexNone
                ' (-4142); Pattern below also gives Nothing where Excel gives xlPatternNone.
                Return Area.GetColorIndex()
            End Get
            Set(colour As Object)
                Area.SetColorIndex(colour)
            End Set
        End Property

        Public Property Pattern As Object
            Get
                Return Area.Sheet.GetCell(Area.R1, Area.C1, False)?.Pattern
            End Get
            Set(newPattern As Object)
                Area.SetCells(Sub(target) target.Pattern = newPattern)
            End Set
        End Property
    End Class

    Public Class Borders
        Private ReadOnly Area As Range

        Friend Sub New(area As Range)
            Me.Area = area
        End Sub

        Public Property LineStyle As Object
            Get
                Return Area.Sheet.GetCell(Area.R1, Area.C1, False)?.LineStyle
            End Get
            Set(style As Object)
                Area.SetCells(Sub(target) target.LineStyle = style)
            End Set
        End Property
    End Class

    Public Class Characters
        Friend ReadOnly Owner As Cell
        Friend ReadOnly Start, Length As Integer

        Friend Sub New(owner As Cell, start As Integer, length As Integer)
            Me.Owner = owner
            Me.Start = start
            Me.Length = length
        End Sub

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        Public ReadOnly Property Text As String
            Get
                Return Mid(Convert.ToString(Owner.Value), Start, Length)
            End Get
        End Property
    End Class

    Public Class Font
        Private ReadOnly Chars As Characters

        Friend Sub New(chars As Characters)
            Me.Chars = chars
        End Sub

        ''' <summary>The colour of the first of these characters; 0 (automatic black) when none was set.</summary>
        Public Property Color As Object
            Get
                Dim run = Chars.Owner.Runs.LastOrDefault(Function(r) r(0) <= Chars.Start AndAlso Chars.Start < r(0) + r(1))
                Return If(run Is Nothing, 0, run(2))
            End Get
            Set(colour As Object)
                Chars.Owner.Runs.Add({Chars.Start, Chars.Length, CInt(colour)})
            End Set
        End Property
    End Class

    Public Class Hyperlink
        Public Property Address As String
        Public Property SubAddress As String
    End Class

    Public Class Hyperlinks
        Private ReadOnly Area As Range

        Friend Sub New(area As Range)
            Me.Area = area
        End Sub

        Private Function Links() As List(Of Hyperlink)
            Return Area.Sheet.CellMap.Where(Function(entry) entry.Value.Link IsNot Nothing AndAlso
                                                Worksheet.RowOf(entry.Key) >= Area.R1 AndAlso Worksheet.RowOf(entry.Key) <= Area.R2 AndAlso
                                                Worksheet.ColumnOf(entry.Key) >= Area.C1 AndAlso Worksheet.ColumnOf(entry.Key) <= Area.C2).
                OrderBy(Function(entry) entry.Key).Select(Function(entry) entry.Value.Link).ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Links().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Hyperlink
            Get
                Return Links()(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>Replaces the anchor cell's link; the cell shows TextToDisplay, or the address when it is empty.</summary>
        Public Function Add(Anchor As Object, Address As String, Optional SubAddress As Object = Nothing, Optional ScreenTip As Object = Nothing,
                            Optional TextToDisplay As Object = Nothing) As Object
            Dim target = CType(Anchor, Range)
            Dim link As New Hyperlink With {.Address = Address, .SubAddress = If(CStr(SubAddress), "")}
            target.Sheet.GetCell(target.R1, target.C1, True).Link = link
            If TextToDisplay IsNot Nothing Then
                target.Value = TextToDisplay
            ElseIf target.Value Is Nothing Then
                target.Value = Address
            End If
            Return link
        End Function
    End Class

    ''' <summary>The drawing objects of a sheet: the stand-in reads none from a book, so it stays empty.</summary>
    Public Class Shapes
        Friend ReadOnly List As New List(Of Shape)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function Item(Index As Object) As Shape
            Return List(CInt(Index) - 1)
        End Function
    End Class

    ''' <summary>A drawing object; none is ever held, so grouping and the clipboard have nothing to act on.</summary>
    Public Class Shape
        Friend Parent As Shapes
        Public Property Type As Global.Microsoft.Office.Core.MsoShapeType
        Public Property Name As String
        Public Property Top As Double
        Public Property Left As Double
        Public Property Height As Double
        Public Property Width As Double
        Public Property TopLeftCell As Range
        Public Property TextFrame As TextFrame
        Public Property Placement As XlPlacement
        Public Property PrintObject As Boolean

        Public Sub Delete()
            Parent.List.Remove(Me)
        End Sub

        Public Sub Ungroup()
        End Sub

        Public Sub Copy()
        End Sub
    End Class

    Public Class TextFrame
        Public Property Characters As Characters
    End Class

    Public Class Comments
        Public ReadOnly Property Count As Integer
            Get
                Return 0
            End Get
        End Property
    End Class

End Namespace
