Public Class MenuTests
    Implements IDisposable

    ' The extension's folder, which holds Settings.ini and Commands.txt. Each test starts from the
    ' shipped Settings.ini and gets it back afterwards.
    Private ReadOnly _ExtDir As String = Path.GetDirectoryName(GetType(FolderIconProMnu).Assembly.Location)
    Private ReadOnly _Settings As String = File.ReadAllText(Path.Combine(_ExtDir, "Settings.ini"))
    Private ReadOnly _Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        File.WriteAllText(Path.Combine(_ExtDir, "Settings.ini"), _Settings)
    End Sub

    Private Function Texts(ByVal _Items As ToolStripItemCollection) As String()
        Return _Items.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToArray
    End Function

    ' The folder's menu as Explorer builds it, with the items that DropDownOpener appends.
    Private Function MainMenu(Optional ByVal _Extension As FolderIconProMnu = Nothing) As ToolStripMenuItem
        _Extension = If(_Extension, New FolderIconProMnu)
        _Extension.ShowMenu({_Folder})
        _Extension.DropDownOpener()
        Return _Extension.MainMenu
    End Function

    <Fact>
    Public Sub OneFolderGivesOneItemAndTwoGiveNoMenu()
        Assert.Equal({"Open Contoso Folder Icon Pro"}, Texts(New FolderIconProMnu().ShowMenu({_Folder}).Items))
        Assert.Null(New FolderIconProMnu().ShowMenu({_Folder, _Folder}))
    End Sub

    <Fact>
    Public Sub DropDownOpenerIsEnglishOnlyWhenTheLanguageSaysSo()
        Dim _Menu As ToolStripMenuItem = MainMenu()
        Assert.Equal({"Contoso Folder Icon Tools", "Quick Icon Change", "Remove Icon", "", "Change Folder Background", "Remove Folder Background", ""}, Texts(_Menu.DropDownItems))
        Assert.Equal("Contoso Folder Icon Settings", Texts(CType(_Menu.DropDownItems(0), ToolStripMenuItem).DropDownItems).Last)

        File.WriteAllText(Path.Combine(_ExtDir, "Settings.ini"), "[Settings]" & vbCrLf & "Language=Persian (fa-IR)" & vbCrLf)
        _Menu = MainMenu()
        Assert.Equal({"ابزار فولدر آیکون", "تغییر سریع آیکون", "حذف آیکون سفارشی", "", "تغییر پس زمینه پوشه", "حذف تصویر پس زمینه", ""}, Texts(_Menu.DropDownItems))
    End Sub

End Class
