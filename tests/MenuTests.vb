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

    ' The commands that the action queues in Commands.txt.
    Private Function Queued(ByVal _Action As Action) As String()
        Dim _Commands As String = Path.Combine(_ExtDir, "Commands.txt")
        Dim _Before As Integer = If(File.Exists(_Commands), File.ReadAllLines(_Commands).Length, 0)
        _Action()
        Return File.ReadAllLines(_Commands).Skip(_Before).ToArray
    End Function

    ' Clicks the item that _Pick finds once the menu is built, and returns the commands it queued.
    Private Function Click(ByVal _Pick As Func(Of FolderIconProMnu, ToolStripItem)) As String
        Dim _Extension As New FolderIconProMnu
        MainMenu(_Extension)
        Return Queued(Sub() _Pick(_Extension).PerformClick()).Single
    End Function

    ' Runs the click, answering the message that it shows as its user would.
    Private Sub Answer(ByVal _Answer As DialogResult, ByVal _Click As Action)
        Dim _Timer As New Timer With {.Interval = 100}
        AddHandler _Timer.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(f) f.Text = "Contoso Folder Icon").ToList.ForEach(Sub(f) f.DialogResult = _Answer)
        _Timer.Start()
        _Click()
        _Timer.Dispose()
    End Sub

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

    <Fact>
    Public Sub OpenAsksAndOnlyYesStartsChangeIcon()
        Answer(DialogResult.No, Sub() Call New FolderIconProMnu().ShowMenu({_Folder}).Items(0).PerformClick())
        Assert.Empty(Process.GetProcessesByName("ChangeIcon"))
        Answer(DialogResult.Yes, Sub() Call New FolderIconProMnu().ShowMenu({_Folder}).Items(0).PerformClick())
        Process.GetProcessesByName("ChangeIcon").Single.Kill()
    End Sub

    <Fact>
    Public Sub WhileChangeIconRunsTheItemQueuesCommand12WithThePosition()
        Dim _App As Process = Process.Start(New ProcessStartInfo(Path.Combine(_ExtDir, "ChangeIcon.exe")) With {.UseShellExecute = False})
        Try
            Dim _Menu As ContextMenuStrip = New FolderIconProMnu().ShowMenu({_Folder})
            Assert.Equal("Contoso Folder Icon Pro", _Menu.Items(0).Text)
            Assert.Equal({_Folder & "|12|" & Control.MousePosition.X & ";" & Control.MousePosition.Y}, Queued(Sub() _Menu.Items(0).PerformClick()))
        Finally
            _App.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub ToolItemsQueueTheirCodes()
        Dim _Tools = Function(_Index As Integer) Click(Function(x) CType(x.MainMenu.DropDownItems(0), ToolStripMenuItem).DropDownItems(_Index))
        Dim _Own = Function(_Index As Integer) Click(Function(x) x.SettingsMenu_03.DropDownItems(_Index))
        Assert.Equal({"3", "4", "7", "5", "6"}.Select(Function(c) _Folder & "|" & c & "|0").Append(_ExtDir & "|11|0"), {0, 1, 2, 3, 4, 6}.Select(_Tools))
        Assert.Equal({"3", "7", "4", "5", "6"}.Select(Function(c) _Folder & "|" & c & "|0").Append(_ExtDir & "|11|0"), {0, 1, 2, 3, 4, 6}.Select(_Own))
        Assert.Equal({_Folder & "|8|0", _Folder & "|9|0"}, {1, 4}.Select(Function(i) Click(Function(x) x.MainMenu.DropDownItems(i))))
    End Sub

    <Fact>
    Public Sub ChangeEvalCountsTheChangeAndQueuesCommandOne()
        Dim _Extension As New FolderIconProMnu
        _Extension.ShowMenu({_Folder})
        Assert.Equal({_Folder & "|1|42"}, Queued(Sub() _Extension.ChangeEval(New ToolStripMenuItem With {.Tag = 42}, EventArgs.Empty)))
        _Extension.ChangeEval(New ToolStripMenuItem With {.Tag = 42}, EventArgs.Empty)
        Assert.Contains("Changes=2", File.ReadAllText(Path.Combine(_ExtDir, "Settings.ini")))
    End Sub

End Class
