' Stand-ins for Windows' scripting objects that ExcelGreper makes with CreateObject:
' VBScript.RegExp on System.Text.RegularExpressions, Scripting.FileSystemObject on System.IO, and
' WScript.Network, which lists the drives mapped and removed through it (this machine starts with
' none).
Imports System.IO
Imports System.Text.RegularExpressions

Namespace VBScript

    Public Class RegExp
        Public Property Pattern As String = ""
        Public Property [Global] As Boolean

        ''' <summary>A cell passed here gives its value.</summary>
        Public Function Test(sourceString As Object) As Boolean
            Return Regex.IsMatch(Convert.ToString(sourceString), Pattern)
        End Function

        ''' <summary>Every match when Global is set, else the first.</summary>
        Public Function Execute(sourceString As Object) As List(Of RegExpMatch)
            Dim found = Regex.Matches(Convert.ToString(sourceString), Pattern).Cast(Of Match)().
                Select(Function(m) New RegExpMatch With {.FirstIndex = m.Index, .Value = m.Value}).ToList()
            Return If([Global], found, found.Take(1).ToList())
        End Function
    End Class

    Public Class RegExpMatch
        Public Property FirstIndex As Integer
        Public Property Value As String
    End Class

End Namespace

Namespace Scripting

    Public Class FileSystemObject
        Public Function GetFolder(FolderPath As String) As Folder
            Return New Folder(New DirectoryInfo(FolderPath.Replace("\"c, "/"c)))
        End Function

        Public Function FolderExists(FolderSpec As String) As Boolean
            Return Directory.Exists(FolderSpec)
        End Function

        Public Function FileExists(FileSpec As String) As Boolean
            Return File.Exists(FileSpec)
        End Function

        Public Function DriveExists(DriveSpec As String) As Boolean
            Return WScript.Network.Mapped.Contains(DriveSpec.TrimEnd(":"c) & ":")
        End Function
    End Class

    ''' <summary>A folder as Windows lists it: subfolders and files in name order.</summary>
    Public Class Folder
        Private ReadOnly Info As DirectoryInfo

        Friend Sub New(info As DirectoryInfo)
            If Not info.Exists Then Throw New DirectoryNotFoundException("Path not found: " & info.FullName)
            Me.Info = info
        End Sub

        Public ReadOnly Property Path As String
            Get
                Return Info.FullName
            End Get
        End Property

        Public ReadOnly Property SubFolders As List(Of Folder)
            Get
                Return Info.GetDirectories().OrderBy(Function(d) d.Name, StringComparer.OrdinalIgnoreCase).Select(Function(d) New Folder(d)).ToList()
            End Get
        End Property

        Public ReadOnly Property Files As List(Of FileInfo)
            Get
                Return Info.GetFiles().OrderBy(Function(f) f.Name, StringComparer.OrdinalIgnoreCase).ToList()
            End Get
        End Property
    End Class

End Namespace

Namespace WScript

    Public Class Network
        ' Drive and remote path, in turn, of every drive mapped here.
        Friend Shared ReadOnly Mapped As New List(Of String)

        Public Function EnumNetworkDrives() As List(Of String)
            Return New List(Of String)(Mapped)
        End Function

        Public Sub MapNetworkDrive(LocalName As String, RemoteName As String)
            Mapped.Add(LocalName)
            Mapped.Add(RemoteName)
        End Sub

        Public Sub RemoveNetworkDrive(Name As String)
            Mapped.RemoveRange(Mapped.IndexOf(Name), 2)
        End Sub
    End Class

End Namespace
