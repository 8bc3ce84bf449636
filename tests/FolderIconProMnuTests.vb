''' <summary>
''' Drives FolderIconProMnu the way Explorer would: ShowMenu with a temporary folder, then
''' DropDownOpener, then clicks, checking what lands in Commands.txt, Settings.ini and the folder's
''' desktop.ini. The field initializers capture the shipped Settings.ini, a new random folder, the
''' ids of ChangeIcon processes already running and the working directory. Dispose puts each of
''' these back, ends only the ChangeIcon processes started since and deletes the folder. The helpers
''' rewrite the extension's real Settings.ini and diff its real Commands.txt around one action, so
''' every test works in the extension's own folder.
''' </summary>
Public Class FolderIconProMnuTests
    Implements IDisposable

    ' The extension's folder, which holds Settings.ini and Commands.txt. Each test starts from the
    ' shipped Settings.ini and gets it back afterwards.
    Private ReadOnly _ExtDir As String = Path.GetDirectoryName(GetType(FolderIconProMnu).Assembly.Location)
    ''' <summary>
    ''' Read when the test object is made, before any test rewrites the file; Dispose writes exactly
    ''' this text back.
    ''' </summary>
    Private ReadOnly _Settings As String = File.ReadAllText(Path.Combine(_ExtDir, "Settings.ini"))
    ''' <summary>
    ''' A random name under the temp path, so each test gets an empty folder of its own, which
    ''' Dispose deletes with everything in it.
    ''' </summary>
    Private ReadOnly _Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    ' The ChangeIcon processes that ran before the test; those that it starts are ended by their id.
    Private ReadOnly _Running As Integer() = Process.GetProcessesByName("ChangeIcon").Select(Function(p) p.Id).ToArray
    ''' <summary>
    ''' Kept because the fallback test moves the working directory into the test's folder, and
    ''' Dispose moves it back before deleting that folder.
    ''' </summary>
    Private ReadOnly _WorkingDirectory As String = Environment.CurrentDirectory

    Private Function ChangeIcon() As Process()
        ' Any process named ChangeIcon whose id was not seen at construction counts as started by
        ' this test; an empty array means none started.
        Return Process.GetProcessesByName("ChangeIcon").Where(Function(p) Not _Running.Contains(p.Id)).ToArray
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ChangeIcon.ToList.ForEach(Sub(p) p.Kill())
        Environment.CurrentDirectory = _WorkingDirectory
        File.WriteAllText(Path.Combine(_ExtDir, "Settings.ini"), _Settings)
        File.SetAttributes(_Folder, FileAttributes.Directory)
        Directory.Delete(_Folder, True)
    End Sub

    ' An icon database made from the shipped schema in the test's folder: the test icon as ID 1 in pack
    ' "Folders", ID 2 in "Folders" but not in the shell, ID 3 in "Arrows".
    Private Function IconDatabase() As String
        Dim _Connection As New SQLiteConnection("Data Source=" & Path.Combine(_Folder, "Icons.db"))
        _Connection.Open()
        Using _Schema As New SQLiteCommand(File.ReadAllText(Path.Combine(_ExtDir, "Icons.sql")), _Connection)
            _Schema.ExecuteNonQuery()
        End Using
        ' Each tuple is (ID, pack name, in-shell flag); every row stores the same Icon.ico bytes,
        ' so any icon found can be compared with that file.
        For Each _Row In {(1, "Folders", 1), (2, "Folders", 0), (3, "Arrows", 1)}
            Using _Insert As New SQLiteCommand("INSERT INTO tblIcons (ID, clmName, clmInShell, clmIcon) VALUES (@ID, @Name, @InShell, @Icon)", _Connection)
                _Insert.Parameters.AddWithValue("@ID", _Row.Item1)
                _Insert.Parameters.AddWithValue("@Name", _Row.Item2)
                _Insert.Parameters.AddWithValue("@InShell", _Row.Item3)
                _Insert.Parameters.AddWithValue("@Icon", File.ReadAllBytes(Path.Combine(_ExtDir, "Icon.ico")))
                _Insert.ExecuteNonQuery()
            End Using
        Next
        _Connection.Dispose()
        Return Path.Combine(_Folder, "Icons.db")
    End Function

    ' Writes Settings.ini's [Settings] with these lines.
    Private Sub Settings(ByVal ParamArray _Lines As String())
        ' The whole file is replaced, so only the given keys exist; with no arguments every key
        ' falls back to its default in Settings._Read.
        File.WriteAllLines(Path.Combine(_ExtDir, "Settings.ini"), {"[Settings]"}.Concat(_Lines))
    End Sub

    Private Function Texts(ByVal _Items As ToolStripItemCollection) As String()
        Return _Items.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToArray
    End Function

    ' The folder's menu as Explorer builds it, with the items that DropDownOpener appends.
    Private Function MainMenu(Optional ByVal _Extension As FolderIconProMnu = Nothing) As ToolStripMenuItem
        ' Passing an instance in lets Click keep hold of it and reach members such as
        ' SettingsMenu_03 after the menu is built.
        _Extension = If(_Extension, New FolderIconProMnu)
        _Extension.ShowMenu({_Folder})
        ' ShowMenu hands over the selected path first, as Explorer does; DropDownOpener then
        ' appends the submenu items read back through MainMenu.
        _Extension.DropDownOpener()
        Return _Extension.MainMenu
    End Function

    ' The commands that the action queues in Commands.txt.
    Private Function Queued(ByVal _Action As Action) As String()
        Dim _Commands As String = Path.Combine(_ExtDir, "Commands.txt")
        Dim _Lines = Function() If(File.Exists(_Commands), File.ReadAllLines(_Commands), {})
        ' A missing Commands.txt counts as zero lines. With 3 lines before and one appended by the
        ' action, Skip(3) returns just that new line.
        Dim _Before As Integer = _Lines().Length
        _Action()
        Return _Lines().Skip(_Before).ToArray
    End Function

    ' Clicks the item that _Pick finds once the menu is built, and returns the commands it queued.
    Private Function Click(ByVal _Pick As Func(Of FolderIconProMnu, ToolStripItem)) As String()
        Dim _Extension As New FolderIconProMnu
        MainMenu(_Extension)
        Return Queued(Sub() _Pick(_Extension).PerformClick())
    End Function

    ' Runs the click, answering the message that it shows as its user would.
    Private Sub Answer(ByVal _Answer As DialogResult, ByVal _Click As Action)
        Dim _Timer As New Timer With {.Interval = 100}
        ' A Windows Forms Timer ticks on this thread, so it fires only while _Click pumps
        ' messages, as a modal dialog does; each tick sets _Answer on every form then open.
        AddHandler _Timer.Tick, Sub() Application.OpenForms.Cast(Of Form).ToList.ForEach(Sub(f) f.DialogResult = _Answer)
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
        ' Seven entries, the two "" being separators; the settings item is the last one in the
        ' first entry's own drop-down.
        Assert.Equal({"Contoso Folder Icon Tools", "Quick Icon Change", "Remove Icon", "", "Change Folder Background", "Remove Folder Background", ""}, Texts(_Menu.DropDownItems))
        Assert.Equal("Contoso Folder Icon Settings", Texts(CType(_Menu.DropDownItems(0), ToolStripMenuItem).DropDownItems).Last)

        Settings("Language=Persian (fa-IR)")
        _Menu = MainMenu()
        Assert.Equal({"ابزار فولدر آیکون", "تغییر سریع آیکون", "حذف آیکون سفارشی", "", "تغییر پس زمینه پوشه", "حذف تصویر پس زمینه", ""}, Texts(_Menu.DropDownItems))
        ' Without the key, the language is English.
        Settings()
        Assert.Equal("Contoso Folder Icon Tools", MainMenu().DropDownItems(0).Text)
    End Sub

    <Fact>
    Public Sub OpenAsksAndOnlyYesStartsChangeIcon()
        ' Only the Yes answer leaves exactly one new ChangeIcon process; No leaves none.
        Answer(DialogResult.No, Sub() Call New FolderIconProMnu().ShowMenu({_Folder}).Items(0).PerformClick())
        Assert.Empty(ChangeIcon)
        Answer(DialogResult.Yes, Sub() Call New FolderIconProMnu().ShowMenu({_Folder}).Items(0).PerformClick())
        Assert.Single(ChangeIcon)
    End Sub

    <Fact>
    Public Sub WhileChangeIconRunsTheItemQueuesCommand12WithThePosition()
        ' ChangeIcon is started first, so the click finds it running and queues code 12 with the
        ' mouse position as X;Y, e.g. folder|12|100;200 for a pointer at (100, 200).
        Process.Start(New ProcessStartInfo(Path.Combine(_ExtDir, "ChangeIcon.exe")) With {.UseShellExecute = False})
        Dim _Menu As ContextMenuStrip = New FolderIconProMnu().ShowMenu({_Folder})
        Assert.Equal("Contoso Folder Icon Pro", _Menu.Items(0).Text)
        Assert.Equal({_Folder & "|12|" & Control.MousePosition.X & ";" & Control.MousePosition.Y}, Queued(Sub() _Menu.Items(0).PerformClick()))
    End Sub

    <Fact>
    Public Sub ToolItemsQueueTheirCodes()
        Dim _Tools = Function(_Index As Integer) Click(Function(x) CType(x.MainMenu.DropDownItems(0), ToolStripMenuItem).DropDownItems(_Index))
        Dim _Own = Function(_Index As Integer) Click(Function(x) x.SettingsMenu_03.DropDownItems(_Index))
        ' Indices 0 to 4 and 6 are clicked, skipping 5. The two submenus give the same codes in
        ' different orders, and both end with code 11 for the extension's folder rather than the
        ' selected one.
        Assert.Equal({"3", "4", "7", "5", "6"}.Select(Function(c) _Folder & "|" & c & "|0").Append(_ExtDir & "|11|0"), {0, 1, 2, 3, 4, 6}.SelectMany(_Tools))
        Assert.Equal({"3", "7", "4", "5", "6"}.Select(Function(c) _Folder & "|" & c & "|0").Append(_ExtDir & "|11|0"), {0, 1, 2, 3, 4, 6}.SelectMany(_Own))
        ' Main-menu entries 1 and 4, Quick Icon Change and Change Folder Background by the English
        ' texts, queue codes 8 and 9.
        Assert.Equal({_Folder & "|8|0", _Folder & "|9|0"}, {1, 4}.SelectMany(Function(i) Click(Function(x) x.MainMenu.DropDownItems(i))))
    End Sub

    <Fact>
    Public Sub ChangeEvalCountsTheChangeAndQueuesCommandOne()
        Dim _Extension As New FolderIconProMnu
        _Extension.ShowMenu({_Folder})
        ' ChangeEval queues code 1 with the item's Tag as value; two calls from the shipped
        ' Settings.ini leave Changes=2.
        Assert.Equal({_Folder & "|1|42"}, Queued(Sub() _Extension.ChangeEval(New ToolStripMenuItem With {.Tag = 42}, EventArgs.Empty)))
        _Extension.ChangeEval(New ToolStripMenuItem With {.Tag = 42}, EventArgs.Empty)
        Assert.Contains("Changes=2", File.ReadAllText(Path.Combine(_ExtDir, "Settings.ini")))
    End Sub

    <Fact>
    Public Sub ChangeWritesTheIconIntoTheFolder()
        Dim _Staging As String = Path.Combine(_Folder, "Staging")
        Dim _Target As String = Directory.CreateDirectory(Path.Combine(_Folder, "Target")).FullName
        Settings("IconPath=" & IconDatabase(), "TempDirectory=" & _Staging)
        Dim _Extension As New FolderIconProMnu
        _Extension.ShowMenu({_Target})
        ' Icon 1 is in the database, so Change queues nothing and writes the icon itself.
        Assert.Empty(Queued(Sub() _Extension.Change(New ToolStripMenuItem With {.Tag = 1}, EventArgs.Empty)))
        ' Captures the icon file name that desktop.ini names with index 0, such as
        ' Icon{421-1500}.ico.
        Dim _Icon As String = Text.RegularExpressions.Regex.Match(File.ReadAllText(Path.Combine(_Target, "desktop.ini")), "IconResource=(Icon\{\d+-\d+\}\.ico),0").Groups(1).Value
        Assert.Equal(File.ReadAllBytes(Path.Combine(_ExtDir, "Icon.ico")), File.ReadAllBytes(Path.Combine(_Target, _Icon)))
        Assert.True(File.Exists(Path.Combine(_Staging, "desktop.ini")) AndAlso File.Exists(Path.Combine(_Staging, _Icon)))
        Assert.Contains("Changes=1", File.ReadAllText(Path.Combine(_ExtDir, "Settings.ini")))
        Assert.True(New DirectoryInfo(_Target).Attributes.HasFlag(FileAttributes.ReadOnly))
    End Sub

    <Fact>
    Public Sub ChangeWithAnUnknownIconFallsBackToTheCompanionApp()
        Settings("IconPath=" & IconDatabase())
        Dim _Extension As New FolderIconProMnu
        _Extension.ShowMenu({_Folder})
        ' Explorer, which runs the extension, works in a folder of its own. An error box is closed.
        Environment.CurrentDirectory = _Folder
        ' ID 99 is not in the database, so Change queues code 1 with 99, as ChangeEval does, and
        ' starts ChangeIcon.
        Answer(DialogResult.OK, Sub() Assert.Equal({_Folder & "|1|99"}, Queued(Sub() _Extension.Change(New ToolStripMenuItem With {.Tag = 99}, EventArgs.Empty))))
        Assert.Single(ChangeIcon)
    End Sub

    <Fact>
    Public Sub RemoveIconTakesOnlyTheIconInsideTheFolderAndDesktopIni()
        ' A sibling of the test's folder, so "..\" plus its name, read from inside that folder,
        ' resolves to it.
        Dim _Outside As String = Path.Combine(Path.GetDirectoryName(_Folder), Path.GetRandomFileName())
        For Each _Case In {(vbCrLf, "Icon{1-2}.ico"), (vbLf, "Icon{1-2}.ico"), (vbLf, "..\" & Path.GetFileName(_Outside))}
            File.WriteAllBytes(Path.Combine(_Folder, "Icon{1-2}.ico"), {0})
            File.WriteAllBytes(_Outside, {0})
            File.WriteAllText(Path.Combine(_Folder, "desktop.ini"), "[.ShellClassInfo]" & _Case.Item1 & "IconResource=" & _Case.Item2 & ",0" & _Case.Item1)
            Click(Function(x) x.MainMenu.DropDownItems(2))
            Assert.False(File.Exists(Path.Combine(_Folder, "desktop.ini")))
            ' The inside icon survives only in the ".." case, while desktop.ini goes in every case
            ' and the outside file is never touched.
            Assert.Equal(_Case.Item2.StartsWith(".."), File.Exists(Path.Combine(_Folder, "Icon{1-2}.ico")))
            Assert.True(File.Exists(_Outside))
        Next
        File.Delete(_Outside)
    End Sub

    <Fact>
    Public Sub RemoveBackgroundBlanksTheImageAndKeepsEveryOtherLine()
        Dim _Ini As String = Path.Combine(_Folder, "desktop.ini")
        File.WriteAllText(_Ini, "[.ShellClassInfo]" & vbCrLf & "IconResource=a.ico,0" & vbCrLf & "[AveFolder]" & vbCrLf & "IconArea_Image=b.jpg" & vbCrLf & "TextColor=1" & vbCrLf)
        Dim _Extension As New FolderIconProMnu
        _Extension.ShowMenu({_Folder})
        ' Mono cannot open a folder, so Process.Start of it throws once desktop.ini is written.
        Assert.Throws(Of ComponentModel.Win32Exception)(Sub() _Extension.RemoveBackGround())
        ' Only IconArea_Image loses its value, and ShadowedText=0 is appended at the end; every
        ' other line and the CRLF endings are kept.
        Assert.Equal("[.ShellClassInfo]" & vbCrLf & "IconResource=a.ico,0" & vbCrLf & "[AveFolder]" & vbCrLf & "IconArea_Image=" & vbCrLf & "TextColor=1" & vbCrLf & "ShadowedText=0" & vbCrLf, File.ReadAllText(_Ini))
    End Sub

    <Fact>
    Public Sub ReadIconsGivesThePacksShellIcons()
        Dim _Extension As New FolderIconProMnu With {._Connection = New SQLiteConnection("Data Source=" & IconDatabase())}
        ' The pack name acts as a pattern, so "Fold%" matches "Folders", and ID 2 is dropped by
        ' its zero in-shell flag.
        Assert.Equal({1L}, _Extension._ReadIcons("Fold%").Rows.Cast(Of DataRow).Select(Function(r) r("ID")))
        Assert.Equal({3L}, _Extension._ReadIcons("Arrows").Rows.Cast(Of DataRow).Select(Function(r) r("ID")))
        Dim _Empty As DataTable = _Extension._ReadIcons("")
        Assert.Equal({"ID", "clmName", "clmInShell", "clmIcon"}, _Empty.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Empty(_Empty.Rows)
    End Sub

    <Fact>
    Public Sub GetIconAndGetImageGiveTheIcon()
        ' Without IconPath, the database is Icons.db in the extension's folder.
        File.Copy(IconDatabase(), Path.Combine(_ExtDir, "Icons.db"), True)
        Settings()
        Dim _Extension As New FolderIconProMnu
        Dim _Bytes As Byte() = _Extension._GetIcon(1)
        ' Deleted before the asserts, so a failing assert leaves no copy in the extension's
        ' folder.
        File.Delete(Path.Combine(_ExtDir, "Icons.db"))
        Assert.Equal(File.ReadAllBytes(Path.Combine(_ExtDir, "Icon.ico")), _Bytes)
        Assert.Equal(New Size(16, 16), _Extension._GetImage(_Bytes).Size)
    End Sub

End Class
