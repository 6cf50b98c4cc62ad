' Stand-in for Microsoft Office's shared library (Microsoft.Office.Core): Excel's file dialog,
' shown as a real Windows Forms OpenFileDialog, and the enumerations ExcelGreper names.
Imports System.Windows.Forms

Namespace Microsoft.Office.Core

    Public Enum MsoFileDialogType
        msoFileDialogFilePicker = 3
    End Enum

    Public Enum MsoShapeType
        msoGroup = 6
    End Enum

    ''' <summary>The file picker, the one kind ExcelGreper asks for.</summary>
    Public Class FileDialog
        Public Property Title As String = ""
        Public Property InitialFileName As String = ""
        Public ReadOnly Property Filters As New List(Of String)
        Public ReadOnly Property SelectedItems As New List(Of String)

        ''' <summary>-1 when one or more files are chosen, 0 on cancel.</summary>
        Public Function Show() As Integer
            SelectedItems.Clear()
            Using dialog As New OpenFileDialog With {.Title = Title, .Multiselect = True}
                If Global.System.IO.Directory.Exists(InitialFileName) Then dialog.InitialDirectory = InitialFileName
                If dialog.ShowDialog() <> DialogResult.OK Then Return 0
                SelectedItems.AddRange(dialog.FileNames)
            End Using
            Return -1
        End Function
    End Class

End Namespace
