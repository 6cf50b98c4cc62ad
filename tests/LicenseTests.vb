Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Win32
Imports Xunit

''' <summary>selectExcute refuses to search without a valid product key; the registry is put back after each test.</summary>
Public Class LicenseTests
    Implements IDisposable

    Private Const KeyPath As String = "Software\ExcelGreper"
    Private Const InvalidKey As String = "プロダクトキーが無効のため、登録が失敗しました。" & vbLf & "再試行しますか"
    ''' <summary>
    ''' The stored key is read before the constructor deletes the subkey, so Dispose can write it
    ''' back once the test ends.
    ''' </summary>
    Private ReadOnly Saved As Object = Registry.CurrentUser.OpenSubKey(KeyPath)?.GetValue("LicenseKey")

    Public Sub New()
        ' Deleting first means each test starts with no key stored; False keeps the call from
        ' throwing when the subkey is absent.
        Registry.CurrentUser.DeleteSubKeyTree(KeyPath, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree(KeyPath, False)
        ' The key is recreated only if one was stored before the test, so a machine that had none
        ' is left with none.
        If Saved IsNot Nothing Then Registry.CurrentUser.CreateSubKey(KeyPath).SetValue("LicenseKey", Saved)
    End Sub

    Private Shared Function RunSelectExcute(ParamArray answers As String()) As (Texts As List(Of String), Searched As Boolean)
        Dim app = OpenToolBook()
        Using dialogs As New Dialogs(answers)
            Call New ExcelGreperTools().selectExcute(app)
            ' Searched is true when selectExcute got as far as creating the 検索結果 sheet.
            Return (dialogs.Texts, app.ActiveWorkbook.Worksheets.Cast(Of Worksheet)().Any(Function(s) s.Name = "検索結果"))
        End Using
    End Function

    <Fact>
    Public Sub WithNoKeyStoredDecliningRegistrationSearchesNothing()
        Dim run = RunSelectExcute("No")
        Assert.Equal({"プロダクトキーの登録を実施しますか"}, run.Texts)
        Assert.False(run.Searched)
        ' An empty subkey with no LicenseKey value still brings up the registration prompt, the
        ' same as no subkey at all.
        Registry.CurrentUser.CreateSubKey(KeyPath).Close()
        Assert.Equal({"プロダクトキーの登録を実施しますか"}, RunSelectExcute("No").Texts)
    End Sub

    <Fact>
    Public Sub StoredKeyThatDoesNotDecryptIsRefused()
        ' A stored value that is not a valid key gives the invalid-key prompt. Cancel declines the
        ' retry, so no search follows.
        Registry.CurrentUser.CreateSubKey(KeyPath).SetValue("LicenseKey", "bm90IGEga2V5")
        Dim run = RunSelectExcute("Cancel")
        Assert.Equal({InvalidKey}, run.Texts)
        Assert.False(run.Searched)
    End Sub

    <Fact>
    Public Sub RegistrationRefusesAWronglyNamedOrUndecryptableFile()
        Dim folder = NewFolder()
        Dim wrongName = IO.Path.Combine(folder, "key.dat"), undecryptable = IO.Path.Combine(folder, "ExcelGreper_LicenseKey1.dat")
        IO.File.WriteAllText(wrongName, "bm90IGEga2V5")
        IO.File.WriteAllText(undecryptable, "bm90IGEga2V5")
        ' The answers go in turn to the register prompt (Yes), the file dialog (open wrongName),
        ' the retry prompt (OK), the file dialog again (open undecryptable) and the retry prompt
        ' (Cancel).
        Dim run = RunSelectExcute("Yes", wrongName & "|Open", "OK", undecryptable & "|Open", "Cancel")
        ' Both file dialogs are recorded from their label text, which contains "File name:".
        ' Filtering them out leaves the three prompts, and the count of five confirms both dialogs
        ' opened.
        Assert.Equal({"プロダクトキーの登録を実施しますか", InvalidKey, InvalidKey}, run.Texts.Where(Function(t) Not t.Contains("File name:")))
        Assert.Equal(5, run.Texts.Count)
        Assert.False(run.Searched)
        ' Neither failed registration may create the subkey.
        Assert.Null(Registry.CurrentUser.OpenSubKey(KeyPath))
    End Sub

End Class
