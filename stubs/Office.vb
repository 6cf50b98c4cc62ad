' Stand-in for Microsoft Office's shared library (Microsoft.Office.Core): Excel's file dialog,
' shown as a real Windows Forms OpenFileDialog (file picker) or FolderBrowserDialog (folder
' picker), and the enumerations ExcelGreper names.
Imports System.Windows.Forms

Namespace Microsoft.Office.Core

    Public Enum MsoFileDialogType
        msoFileDialogFilePicker = 3
        msoFileDialogFolderPicker = 4
    End Enum

    Public Enum MsoShapeType
        msoGroup = 6
    End Enum

    ''' <summary>The file picker or the folder picker, the kinds ExcelGreper asks for.</summary>
    Public Class FileDialog
        Private ReadOnly DialogType As MsoFileDialogType
        Public Property Title As String = ""
        Public Property InitialFileName As String = ""
        Public ReadOnly Property Filters As New List(Of String)
        Public ReadOnly Property SelectedItems As New List(Of String)

        Friend Sub New(dialogType As MsoFileDialogType)
            Me.DialogType = dialogType
        End Sub

        ''' <summary>-1 when one or more files, or a folder, are chosen, 0 on cancel.</summary>
        Public Function Show() As Integer
            SelectedItems.Clear()
            If DialogType = MsoFileDialogType.msoFileDialogFolderPicker Then
                Using dialog As New FolderBrowserDialog With {.Description = Title}
                    If dialog.ShowDialog() <> DialogResult.OK Then Return 0
                    SelectedItems.Add(dialog.SelectedPath)
                End Using
                Return -1
            End If
            Using dialog As New OpenFileDialog With {.Title = Title, .Multiselect = True}
                If Global.System.IO.Directory.Exists(InitialFileName) Then dialog.InitialDirectory = InitialFileName
                If dialog.ShowDialog() <> DialogResult.OK Then Return 0
                SelectedItems.AddRange(dialog.FileNames)
            End Using
            Return -1
        End Function
    End Class

End Namespace
