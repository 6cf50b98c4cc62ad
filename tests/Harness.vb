Imports System.Reflection
Imports Forms = System.Windows.Forms
Imports Microsoft.Office.Interop.Excel
Imports NPOI.SS.UserModel
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the dialogs that open while it lives, from a Windows Forms timer: each answer is the
''' caption of the button to click, or "text|button" to type the text first (in a folder browser,
''' to select the folder of that path). Texts records what each dialog said.
''' </summary>
Friend Class Dialogs
    Implements IDisposable

    Private ReadOnly Ticker As New Forms.Timer With {.Interval = 200}
    Private ReadOnly Answers As Queue(Of String)
    Private ReadOnly Answered As New List(Of Forms.Form)
    Public ReadOnly Texts As New List(Of String)

    Public Sub New(ParamArray answers As String())
        Me.Answers = New Queue(Of String)(answers)
        AddHandler Ticker.Tick, AddressOf Answer
        Ticker.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs)
        For Each dialog In Forms.Application.OpenForms.Cast(Of Forms.Form)().Where(Function(f) f.Visible AndAlso Not Answered.Contains(f)).ToList()
            Answered.Add(dialog)
            Dim message = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(dialog)
            Texts.Add(If(message, String.Join(" ", dialog.Controls.OfType(Of Forms.Label)().Select(Function(l) l.Text))).ToString())
            If Answers.Count = 0 Then
                dialog.Close()
                Continue For
            End If
            Dim parts = Answers.Dequeue().Split("|"c)
            Dim tree = dialog.Controls.OfType(Of Forms.TreeView)().FirstOrDefault()
            If parts.Length = 2 AndAlso tree IsNot Nothing Then
                tree.SelectedNode = FolderNode(tree.Nodes, parts(0))
            ElseIf parts.Length = 2 Then
                dialog.Controls.OfType(Of Forms.Control)().First(Function(c) TypeOf c Is Forms.TextBox OrElse
                    (TypeOf c Is Forms.ComboBox AndAlso CType(c, Forms.ComboBox).DropDownStyle <> Forms.ComboBoxStyle.DropDownList)).Text = parts(0)
            End If
            Dim button = dialog.Controls.OfType(Of Forms.Button)().FirstOrDefault(Function(b) b.Text = parts.Last())
            If button Is Nothing Then dialog.Close() Else button.PerformClick()
        Next
    End Sub

    ''' <summary>Expands the folder browser's nodes down to the one tagged with the path.</summary>
    Private Shared Function FolderNode(nodes As Forms.TreeNodeCollection, path As String) As Forms.TreeNode
        For Each node As Forms.TreeNode In nodes
            Dim tag = CStr(node.Tag)
            If tag = path Then Return node
            If tag = "Desktop://" OrElse tag = "MyComputer://" OrElse (tag <> "" AndAlso path.StartsWith(tag)) Then
                node.Expand()
                Dim found = FolderNode(node.Nodes, path)
                If found IsNot Nothing Then Return found
            End If
        Next
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Dispose()
    End Sub
End Class

Friend Module Harness

    Public ReadOnly ToolBook As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ExcelGreper.xlsx")

    ''' <summary>Opens the tool book as the example does: in a new Excel, with 検索条件 active.</summary>
    Public Function OpenToolBook() As Application
        Dim app As New Application()
        CType(app.Workbooks.Open(ToolBook).Worksheets("検索条件"), Worksheet).Activate()
        Return app
    End Function

    Public Sub SetField(tools As ExcelGreperTools, name As String, value As Object)
        GetType(ExcelGreperTools).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static).SetValue(tools, value)
    End Sub

    Public Function CallPrivate(tools As ExcelGreperTools, name As String, ParamArray args As Object()) As Object
        Return GetType(ExcelGreperTools).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(tools, args)
    End Function

    Public Function NewFolder() As String
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "ExcelGreperTests", Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Writes a book with NPOI; each row is its cells' texts joined by "|".</summary>
    Public Sub WriteBook(path As String, ParamArray sheets As (Name As String, Hidden As Boolean, Rows As String())())
        Dim book As IWorkbook = If(path.EndsWith("x"), New NPOI.XSSF.UserModel.XSSFWorkbook(), CType(New NPOI.HSSF.UserModel.HSSFWorkbook(), IWorkbook))
        For Each sheet In sheets
            Dim target = book.CreateSheet(sheet.Name)
            If sheet.Hidden Then book.SetSheetHidden(book.GetSheetIndex(target), SheetState.Hidden)
            For r = 0 To sheet.Rows.Length - 1
                Dim row = target.CreateRow(r)
                Dim cells = sheet.Rows(r).Split("|"c)
                For c = 0 To cells.Length - 1
                    If cells(c) <> "" Then row.CreateCell(c).SetCellValue(cells(c))
                Next
            Next
        Next
        Using stream = IO.File.Create(path)
            book.Write(stream)
        End Using
    End Sub

    ''' <summary>
    ''' Runs the search as selectExcute does behind the licence check: the fields it sets from
    ''' 検索条件 (all sheets, every row, plain text folded in case and width, the given keys, every
    ''' book), changed by options, then g_getpath, g_getproject, sheetInit and editexcute. Without
    ''' dialogs, any dialog that opens fails the test.
    ''' </summary>
    Public Function RunSearch(folder As String, keys As String(), Optional options As Action(Of ExcelGreperTools) = Nothing, Optional app As Application = Nothing, Optional dialogs As Dialogs = Nothing) As Worksheet
        If dialogs Is Nothing Then
            Using unexpected As New Dialogs()
                Dim found = RunSearch(folder, keys, options, app, unexpected)
                Assert.Empty(unexpected.Texts)
                Return found
            End Using
        End If
        app = If(app, OpenToolBook())
        Dim tools As New ExcelGreperTools()
        SetField(tools, "appExcel", app)
        SetField(tools, "workbook", app.ActiveWorkbook)
        SetField(tools, "MSGBOX_Flg", True)
        SetField(tools, "G_PassWord", "1")
        Dim result = CType(CallPrivate(tools, "selectResultSheetMake"), Worksheet)
        SetField(tools, "ResultSheet", result)
        SetField(tools, "G_SelectofFileName", {"", "*.xls", "*.xlt", "*.xlsx"})
        SetField(tools, "SheetNoWK", "ALLSheets")
        SetField(tools, "Gyou_From", 1L)
        SetField(tools, "Gyou_To", 65536L)
        SetField(tools, "TextSelectFlg", True)
        SetField(tools, "Key_Table", {""}.Concat(keys).ToArray())
        SetField(tools, "FlgNotsearch", keys.Length = 0)
        SetField(tools, "RegKey_table", {Nothing}.Concat(keys.Select(Function(k) CallPrivate(tools, "getRegularExpressObject", k))).ToArray())
        options?.Invoke(tools)
        Assert.True(CBool(CallPrivate(tools, "g_getpath", folder)))
        Assert.True(CBool(CallPrivate(tools, "g_getproject")))
        CallPrivate(tools, "sheetInit")
        CallPrivate(tools, "editexcute")
        Return result
    End Function

    ''' <summary>The texts of a result row from column A to the last filled one, joined by "|".</summary>
    Public Function RowText(sheet As Worksheet, row As Integer) As String
        Return String.Join("|", Enumerable.Range(1, 12).Select(Function(c) CType(sheet.Cells(row, c), Range).ToString())).TrimEnd("|"c)
    End Function

    ''' <summary>Column C of every hit row ("sheet&lt;第n行&gt;"), then its key and text found.</summary>
    Public Function Hits(result As Worksheet) As String()
        Return Enumerable.Range(3, 40).Where(Function(r) RowText(result, r).StartsWith("|")).
            Select(Function(r) String.Join("|", RowText(result, r).Split("|"c).Skip(2).Take(3))).ToArray()
    End Function

End Module
