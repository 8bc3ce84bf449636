' Adds a context-menu entry, built with SharpShell, for a single selected folder in Explorer, and
' turns its clicks into icon or background changes for that folder. CanShowMenu accepts only one
' selected item and rebuilds the menu through UpdateMenu, CreateMenu and MenuDirectory, which
' replace the shared menu and MainMenu fields on every build. Whether the top item offers to
' launch ChangeIcon.exe or sends a command depends on whether a ChangeIcon process is already
' running. The MenuFunctions handlers pass a path and an IconSourceType to
' mduCodes.Settings.NewCommand and then dispose MainMenu. Change writes desktop.ini and an .ico
' file straight into the folder, and falls back to a command if any step throws.
Imports SharpShell.SharpContextMenu
Imports SharpShell.Attributes
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Diagnostics
Imports System.IO
Imports MSTech.Message
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Threading
Imports System.Data.SQLite
Imports System.Data

''' <summary>
''' The Directory association makes Explorer offer this menu for folder items, so SelectedItemPaths
''' holds folder paths, not file paths.
''' </summary>
<ComVisible(True)>
<COMServerAssociation(AssociationType.Directory)>
Public Class FolderIconProMnu
    Inherits SharpContextMenu

    ''' <summary>
    ''' The strip handed back to the shell. MenuDirectory swaps in a new instance on every build, so
    ''' any older reference points at a strip that may already be disposed.
    ''' </summary>
    Private WithEvents menu As New ContextMenuStrip
    ''' <summary>
    ''' The top-level item placed in menu. The removal handlers and every MenuFunctions handler
    ''' dispose it after acting, and MenuDirectory builds a new one each time.
    ''' </summary>
    Public MainMenu As ToolStripMenuItem
    Private _Table_1 As New DataTable
    Private _Table_2 As New DataTable
    Private _Table_3 As New DataTable
    Private _Table_4 As New DataTable
    Private _Table_5 As New DataTable
    Public _Connection As SQLiteConnection
    Private _Th As New Thread(AddressOf CreateMenu)
    Private _handleradded As Boolean = False
    ''' <summary>
    ''' Cursor position taken when the menu is built. _OpenMenu sends it later as "X;Y", so it
    ''' reflects where the right-click happened rather than where the item was clicked.
    ''' </summary>
    Private _MousePos As System.Drawing.Point

    ''' <summary>
    ''' These values go as the second argument to NewCommand. _OpenMenu passes 12, which is past the
    ''' last member here (Settings = 11).
    ''' </summary>
    Enum IconSourceType
        RemoveIcon = 0
        DataBase = 1
        IconFile = 2
        FromDB = 3
        FromFile = 4
        FromBasic = 5
        FromAdvanced = 6
        FromWindows = 7
        FromQuick = 8
        ChangeBackground = 9
        RemoveBackGround = 10
        Settings = 11
    End Enum

    ''' <summary>
    ''' A Declare without Unicode marshals strings as ANSI, which matches the A entry point. The Auto
    ''' Declare takes WritePrivateProfileStringW with Unicode strings on Windows, so a folder path
    ''' outside the ANSI code page arrives whole.
    ''' </summary>
    Declare Function GetPrivateProfileStringA Lib "kernel32.dll" (ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String, ByVal ReturnedString As String, ByVal Size As Integer, ByVal INIFile As String) As Integer
    Declare Auto Function WritePrivateProfileString Lib "kernel32.dll" (ByVal Section As String, ByVal Key As String, ByVal Value As String, ByVal INIFile As String) As Integer

    ''' <summary>
    ''' Showing is refused for zero or several selected items. For exactly one item, the menu is
    ''' rebuilt before the shell asks for it, so the cursor position and the process check are
    ''' current.
    ''' </summary>
    Protected Overrides Function CanShowMenu() As Boolean
        If SelectedItemPaths.Count = 1 Then
            UpdateMenu()
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing after showing the message if building fails. The shell then gets no strip
    ''' for this call.
    ''' </summary>
    Protected Overrides Function CreateMenu() As ContextMenuStrip
        Try
            menu.Items.Clear()
            MenuDirectory()
            Return menu
        Catch ex As Exception
            MessageBox.Show(45 & vbNewLine & ex.Message)
            Return Nothing
        End Try

    End Function

    Public Sub _MDispose()
    End Sub

    ''' <summary>
    ''' Disposes the current item and strip, then stores whatever CreateMenu returns. After a
    ''' failure that is Nothing, and DropDownOpener treats that as a reason to build a fresh
    ''' MainMenu.
    ''' </summary>
    Private Sub UpdateMenu()
        Try
            If Not MainMenu Is Nothing Then
                MainMenu.Dispose()
            End If

            If Not menu Is Nothing Then
                menu.Dispose()
            End If
            menu = CreateMenu()
        Catch ex As Exception
            MessageBox.Show(57 & vbNewLine & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The empty catches absorb Dispose failures. On the first build MainMenu is still Nothing, so
    ''' its Dispose throws and is ignored.
    ''' </summary>
    Protected Sub MenuDirectory()
        Try
            Try
                MainMenu.Dispose()
            Catch ex As Exception

            End Try
            Try
                menu.Dispose()
            Catch ex As Exception

            End Try
            menu = New ContextMenuStrip

            ' And evaluates both lookups. The vshost name covers the helper when it runs under the
            ' Visual Studio host process. With neither running, a click offers to start the
            ' program. Otherwise the click sends a command to it.
            If Process.GetProcessesByName("ChangeIcon").Count = 0 And Process.GetProcessesByName("ChangeIcon.vshost").Count = 0 Then
                MainMenu = New ToolStripMenuItem
                MainMenu.Text = "Open Contoso Folder Icon Pro"
                MainMenu.Image = My.Resources.Logo16
                AddHandler MainMenu.Click, AddressOf _OpenAgent
            Else
                MainMenu = New ToolStripMenuItem
                MainMenu.Text = "Contoso Folder Icon Pro"
                MainMenu.Image = My.Resources.Logo16
                AddHandler MainMenu.Click, AddressOf _OpenMenu
            End If
            _MousePos = Control.MousePosition

            menu.Items.Clear()
            menu.Items.Add(MainMenu)
        Catch ex As Exception
            MessageBox.Show(174 & vbNewLine & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Only the exact value "English (en-US)" picks English here. DropDownOpener and
    ''' SettingsMenu_03 accept any value containing "English". Both cultures are set on the calling
    ''' thread and remain in effect after the dialog closes.
    ''' </summary>
    Private Sub _OpenAgent(ByVal sender As Object, ByVal e As EventArgs)
        Dim _Words As String = ""
        If Settings.Language = "English (en-US)" Then
            _Words = "Do you want to open the Contoso Folder Icon - Icon Changer?"
            Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en")
            Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("en")
        Else
            _Words = "آیا می خواهید رابط تغییر آیکون نرم افزار فولدر آیکون را باز کنید؟"
            Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("fa")
            Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("fa")
        End If
        Dim _M As New MSTech.Message.Message
        _M.Buttons = MessageBoxButtons.YesNo
        _M.Text = _Words
        _M.Title = "Contoso Folder Icon"
        ' Starts ChangeIcon.exe from the folder this assembly runs in, and only on a Yes answer.
        If _M.Show = DialogResult.Yes Then
            Process.Start(My.Application.Info.DirectoryPath & "\ChangeIcon.exe")
        End If

    End Sub

    ''' <summary>
    ''' Uses _Connection, which nothing in this class assigns, so a caller must set it first. The
    ''' adapter opens and closes a closed connection itself. The value goes to LIKE unchanged, so
    ''' callers add % for partial matches. An empty pack yields the view's columns with only rows
    ''' whose ID is -1.
    ''' </summary>
    Public Function _ReadIcons(ByVal _Pack As String) As DataTable
        If _Pack <> "" Then
            Dim _Dbd As New SQLiteDataAdapter("Select * From vShellIcons Where clmName Like @Pack AND clmInShell=1", _Connection)
            _Dbd.SelectCommand.Parameters.AddWithValue("@Pack", _Pack)
            Dim _Tbl As New DataTable
            _Dbd.Fill(_Tbl)
            _Dbd.Dispose()
            Return _Tbl
        Else
            Dim _Dbd As New SQLiteDataAdapter("Select * From vShellIcons Where ID=-1", _Connection)
            Dim _Tbl As New DataTable
            _Dbd.Fill(_Tbl)
            _Dbd.Dispose()
            Return _Tbl
        End If
    End Function

    ''' <summary>
    ''' Appends to MainMenu rather than replacing its items, so each call adds another full set. A
    ''' new MainMenu is created only when menu is Nothing.
    ''' </summary>
    Public Sub DropDownOpener()
        Try
            Dim Remove As ToolStripMenuItem
            If menu Is Nothing Then
                MainMenu = New ToolStripMenuItem
                MainMenu.Text = "Contoso Folder Icon Pro"
                MainMenu.Image = My.Resources.Logo16
            End If

            Dim Tool As New ToolStripMenuItem
            Tool.Image = My.Resources.Services_16px
            ' Every item in this submenu wires to a handler that sends a NewCommand. The English
            ' and non-English lists differ only in their text.
            With Tool.DropDownItems
                If Settings.Language.Contains("English") Then
                    Tool.Text = "Contoso Folder Icon Tools"
                    .Add("From Icon Library", My.Resources.Logo16, AddressOf _Library)
                    .Add("From Custom Source", My.Resources.Open_16px, AddressOf _CustomSource)
                    .Add("From Windows Icons", My.Resources.icons8_windows_client_16, AddressOf _Windows)
                    .Add("Create Simple Icon", My.Resources.Paint_Palette_16px, AddressOf _SimpleIcon)
                    .Add("Create Advanced Icon", My.Resources.Edit_Image_16px, AddressOf _AdvancedIcon)
                    .Add("-")
                    .Add("Contoso Folder Icon Settings", My.Resources.Settings_16px, AddressOf _Settings)
                Else
                    Tool.Text = "ابزار فولدر آیکون"
                    .Add("از کتابخانه آیکون", My.Resources.Logo16, AddressOf _Library)
                    .Add("از منبع دلخواه", My.Resources.Open_16px, AddressOf _CustomSource)
                    .Add("از آیکون های ویندوز", My.Resources.icons8_windows_client_16, AddressOf _Windows)
                    .Add("ایجاد آیکون ساده", My.Resources.Paint_Palette_16px, AddressOf _SimpleIcon)
                    .Add("ایجاد آیکون حرفه ای", My.Resources.Edit_Image_16px, AddressOf _AdvancedIcon)
                    .Add("-")
                    .Add("تنظیمات برنامه", My.Resources.Settings_16px, AddressOf _Settings)
                End If

            End With

            MainMenu.DropDownItems.Add(Tool)

            ' Quick change goes through NewCommand. Remove gets its own item so it can use the
            ' RemoveIcon handler, which works in-process.
            If Settings.Language.Contains("English") Then
                MainMenu.DropDownItems.Add("Quick Icon Change", My.Resources.Metamorphose_16px, AddressOf _QuickChange)
                Remove = New ToolStripMenuItem
                Remove.Text = "Remove Icon"
                Remove.Image = My.Resources.Delete_16px
                With Remove
                    AddHandler .Click, AddressOf RemoveIcon
                    MainMenu.DropDownItems.Add(Remove)
                End With
            Else
                MainMenu.DropDownItems.Add("تغییر سریع آیکون", My.Resources.Metamorphose_16px, AddressOf _QuickChange)
                Remove = New ToolStripMenuItem
                Remove.Text = "حذف آیکون سفارشی"
                Remove.Image = My.Resources.Delete_16px
                With Remove
                    AddHandler .Click, AddressOf RemoveIcon
                    MainMenu.DropDownItems.Add(Remove)
                End With
            End If

            MainMenu.DropDownItems.Add("-")
            If Settings.Language.Contains("English") Then
                MainMenu.DropDownItems.Add("Change Folder Background", My.Resources.FullImage_16px, AddressOf _ChangeBackground)
                MainMenu.DropDownItems.Add("Remove Folder Background", My.Resources.Delete_16px, AddressOf RemoveBackGround)
            Else
                MainMenu.DropDownItems.Add("تغییر پس زمینه پوشه", My.Resources.FullImage_16px, AddressOf _ChangeBackground)
                MainMenu.DropDownItems.Add("حذف تصویر پس زمینه", My.Resources.Delete_16px, AddressOf RemoveBackGround)
            End If

            MainMenu.DropDownItems.Add("-")
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a standalone tools submenu with the same handlers as in DropDownOpener, in a
    ''' different order. The item is returned unattached, so the caller decides where it goes.
    ''' </summary>
    Function SettingsMenu_03() As ToolStripMenuItem
        Dim _Menu As New ToolStripMenuItem
        With _Menu
            .Image = My.Resources.Settings_16px
            With .DropDownItems
                If Settings.Language.Contains("English") Then
                    _Menu.Text = "Contoso Folder Icon Tools"
                    .Add("Icon Library", My.Resources.Tiles_16px, AddressOf _Library)
                    .Add("Windows Icons", My.Resources.icons8_windows_client_16, AddressOf _Windows)
                    .Add("From Custom Source", My.Resources.Open_16px, AddressOf _CustomSource)
                    .Add("Create New Icon Basic", My.Resources.Edit_Image_16px, AddressOf _SimpleIcon)
                    .Add("Create New Icon Advanced", My.Resources.Paint_Palette_16px, AddressOf _AdvancedIcon)
                    .Add("-")
                    .Add("Right Click Menu Settings", My.Resources.Settings_16px, AddressOf _Settings)
                Else
                    _Menu.Text = "ابزار فولدر آیکون"
                    .Add("کتابخانه آیکون", My.Resources.Tiles_16px, AddressOf _Library)
                    .Add("آیکون های ویندوز", My.Resources.icons8_windows_client_16, AddressOf _Windows)
                    .Add("از منابع دلخواه", My.Resources.Open_16px, AddressOf _CustomSource)
                    .Add("ایجاد آیکون ساده", My.Resources.Edit_Image_16px, AddressOf _SimpleIcon)
                    .Add("ایجاد آیکون حرفه ای", My.Resources.Paint_Palette_16px, AddressOf _AdvancedIcon)
                    .Add("-")
                    .Add("تنظیمات منوی راست کلیک", My.Resources.Settings_16px, AddressOf _Settings)
                End If
            End With
        End With
        Return _Menu
    End Function

    ''' <summary>
    ''' After the folder's custom icon is removed, SHCNE_ASSOCCHANGED with null items asks the shell
    ''' to refresh icons in general, so the old folder icon is redrawn.
    ''' </summary>
    Private Sub RemoveIcon(ByVal sender As Object, ByVal e As EventArgs)
        mduCodes.RemoveTheIcon(SelectedItemPaths.First)

        mduRefresh.SHChangeNotify(HChangeNotifyEventID.SHCNE_ASSOCCHANGED, HChangeNotifyFlags.SHCNF_IDLIST, IntPtr.Zero, IntPtr.Zero)
        MainMenu.Dispose()
    End Sub

    ''' <summary>
    ''' Writes into the AveFolder section of the selected folder's desktop.ini. An empty string
    ''' leaves IconArea_Image present but blank rather than deleting it, and
    ''' WritePrivateProfileString creates the file or section if missing. The folder is then opened
    ''' in Explorer to show the result.
    ''' </summary>
    Public Sub RemoveBackGround()
        Dim _Path As String = SelectedItemPaths.First & "\desktop.ini"
        WritePrivateProfileString("AveFolder", "IconArea_Image", "", _Path)
        WritePrivateProfileString("AveFolder", "ShadowedText", "0", _Path)
        Process.Start(SelectedItemPaths.First)
        MainMenu.Dispose()
    End Sub

    ''' <summary>
    ''' Delegates the byte-to-image conversion entirely to mduImage.
    ''' </summary>
    Public Function _GetImage(ByVal _Byte As Byte()) As Image
        Return mduImage._I_ImageFromByte(_Byte)
    End Function

    ''' <summary>
    ''' The sender's Tag is the tblIcons ID of the chosen icon; it is read late-bound. Files are
    ''' staged in the user temp folder, mirrored into Settings.TempDirectory, then copied into the
    ''' selected folder. Any exception along the way hands the same ID to ChangeIcon.exe through
    ''' NewCommand instead.
    ''' </summary>
    Public Sub Change(ByVal sender As Object, ByVal e As EventArgs)
        Randomize()
        Settings.CountChange()
        Dim _SelectedPath = SelectedItemPaths.First
        Dim _IconTemp As String = ""
        Try
            If FileIO.FileSystem.DirectoryExists(_SelectedPath) Then
                Dim _Type As Integer = CInt(sender.tag)
                mduCodes.RemoveTheIcon(_SelectedPath)

                If Not IO.Directory.Exists(mduCodes.Settings.TempDirectory) Then
                    IO.Directory.CreateDirectory(mduCodes.Settings.TempDirectory)
                End If

                ' Builds a suffix from two rounded random numbers in 0–1000 and 0–2000. For
                ' example, Rnd values 0.1234 and 0.5678 give 123 and 1136, so the file becomes
                ' "Icon{123-1136}.ico".
                Dim _Rnd As String = CInt(Rnd() * 1000).ToString & "-" & CInt(Rnd() * 2000).ToString
                _IconTemp = My.Computer.FileSystem.SpecialDirectories.Temp & "\Icon{" & _Rnd & "}.ico"
                Dim _IconPath As String = _SelectedPath & "\Icon{" & _Rnd & "}.ico"
                ' _GetIcon throws when no row has this ID, which sends control to the catch and
                ' its NewCommand fallback.
                FileIO.FileSystem.WriteAllBytes(_IconTemp, _GetIcon(_Type), False)
                Dim _IconPublic As String = mduCodes.Settings.TempDirectory & "\Icon{" & _Rnd & "}.ico"
                Dim _Inipath As String = _SelectedPath & "\desktop.ini"
                Dim _TextString As New StringBuilder

                ' XP reads IconFile and IconIndex, and later systems read IconResource as
                ' "file,index". Both point to the icon by a name relative to the folder, so
                ' desktop.ini and the .ico must sit side by side.
                If My.Computer.Info.OSFullName.Contains("XP") Then
                    _TextString.AppendLine("[.ShellClassInfo]")
                    _TextString.AppendLine("IconFile=Icon{" & _Rnd & "}.ico")
                    _TextString.AppendLine("IconIndex=0")
                    _TextString.AppendLine()
                    _TextString.AppendLine("[ViewState]")
                    _TextString.AppendLine("Mode=")
                    _TextString.AppendLine("Vid=")
                    _TextString.AppendLine("FolderType=Generic")
                    _TextString.AppendLine()
                    FileIO.FileSystem.WriteAllText(My.Computer.FileSystem.SpecialDirectories.Temp & "\desktop.txt", _TextString.ToString, False)
                Else
                    _TextString.AppendLine("[.ShellClassInfo]")
                    _TextString.AppendLine("IconResource=Icon{" & _Rnd & "}.ico,0")
                    _TextString.AppendLine()
                    _TextString.AppendLine("[ViewState]")
                    _TextString.AppendLine("Mode=")
                    _TextString.AppendLine("Vid=")
                    _TextString.AppendLine("FolderType=Generic")
                    _TextString.AppendLine()
                    FileIO.FileSystem.WriteAllText(My.Computer.FileSystem.SpecialDirectories.Temp & "\desktop.txt", _TextString.ToString, False)
                End If
                mduCodes.RemoveTheIcon(mduCodes.Settings.TempDirectory)
                ' CopyFile does not overwrite by default, so a desktop.ini or icon already at the
                ' destination raises an exception and leads to the fallback path.
                FileIO.FileSystem.CopyFile(My.Computer.FileSystem.SpecialDirectories.Temp & "\desktop.txt", mduCodes.Settings.TempDirectory & "\desktop.ini")
                FileIO.FileSystem.CopyFile(_IconTemp, _IconPublic)

                ' Resetting to Normal first clears attributes such as ReadOnly before Hidden and
                ' System are added one at a time.
                FileIO.FileSystem.GetFileInfo(mduCodes.Settings.TempDirectory & "\desktop.ini").Attributes = IO.FileAttributes.Normal
                FileIO.FileSystem.GetFileInfo(mduCodes.Settings.TempDirectory & "\desktop.ini").Attributes = FileIO.FileSystem.GetFileInfo(mduCodes.Settings.TempDirectory & "\desktop.ini").Attributes Or IO.FileAttributes.Hidden
                FileIO.FileSystem.GetFileInfo(mduCodes.Settings.TempDirectory & "\desktop.ini").Attributes = FileIO.FileSystem.GetFileInfo(mduCodes.Settings.TempDirectory & "\desktop.ini").Attributes Or IO.FileAttributes.System
                FileIO.FileSystem.GetFileInfo(mduCodes.Settings.TempDirectory & "\Icon{" & _Rnd & "}.ico").Attributes = IO.FileAttributes.Hidden

                ' Clears and rebuilds the TempDirectory copy once more, writing the same ini and
                ' icon with the same attributes before Refresh.bat runs.
                mduCodes.RemoveTheIcon(mduCodes.Settings.TempDirectory)
                FileIO.FileSystem.CopyFile(My.Computer.FileSystem.SpecialDirectories.Temp & "\desktop.txt", mduCodes.Settings.TempDirectory & "\desktop.ini")
                FileIO.FileSystem.CopyFile(_IconTemp, _IconPublic)

                FileIO.FileSystem.GetFileInfo(mduCodes.Settings.TempDirectory & "\desktop.ini").Attributes = IO.FileAttributes.Normal
                FileIO.FileSystem.GetFileInfo(mduCodes.Settings.TempDirectory & "\desktop.ini").Attributes = FileIO.FileSystem.GetFileInfo(mduCodes.Settings.TempDirectory & "\desktop.ini").Attributes Or IO.FileAttributes.Hidden
                FileIO.FileSystem.GetFileInfo(mduCodes.Settings.TempDirectory & "\desktop.ini").Attributes = FileIO.FileSystem.GetFileInfo(mduCodes.Settings.TempDirectory & "\desktop.ini").Attributes Or IO.FileAttributes.System
                FileIO.FileSystem.GetFileInfo(mduCodes.Settings.TempDirectory & "\Icon{" & _Rnd & "}.ico").Attributes = IO.FileAttributes.Hidden

                ' Refresh.bat runs with a hidden window, once here and again after the folder's
                ' own files are in place.
                Dim _Refresh As Process = New Process()
                _Refresh.StartInfo.FileName = My.Application.Info.DirectoryPath & "\Refresh.bat"
                _Refresh.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                _Refresh.Start()
                ' From here the files land in the selected folder itself. The ini and the icon get
                ' the same attribute treatment as the TempDirectory copy.
                FileIO.FileSystem.CopyFile(My.Computer.FileSystem.SpecialDirectories.Temp & "\desktop.txt", _Inipath)
                FileIO.FileSystem.CopyFile(_IconTemp, _IconPath)
                FileIO.FileSystem.GetFileInfo(_SelectedPath & "\desktop.ini").Attributes = IO.FileAttributes.Normal
                FileIO.FileSystem.GetFileInfo(_SelectedPath & "\desktop.ini").Attributes = FileIO.FileSystem.GetFileInfo(_SelectedPath & "\desktop.ini").Attributes Or IO.FileAttributes.Hidden
                FileIO.FileSystem.GetFileInfo(_SelectedPath & "\desktop.ini").Attributes = FileIO.FileSystem.GetFileInfo(_SelectedPath & "\desktop.ini").Attributes Or IO.FileAttributes.System

                FileIO.FileSystem.GetFileInfo(_SelectedPath & "\Icon{" & _Rnd & "}.ico").Attributes = IO.FileAttributes.Hidden
                _Refresh.Start()
                ' The temp icon is deleted for good, not sent to the Recycle Bin, because copies
                ' now exist in the folder and in TempDirectory.
                FileIO.FileSystem.DeleteFile(_IconTemp, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)

                ' Explorer reads a folder's desktop.ini only when the folder has the ReadOnly or
                ' System attribute. The last assignment leaves ReadOnly and Directory, which is
                ' enough for the icon to show.
                Dim _DInfo As New DirectoryInfo(_SelectedPath)
                _DInfo.Attributes = IO.FileAttributes.Directory Or IO.FileAttributes.Normal
                _DInfo.Attributes = IO.FileAttributes.ReadOnly Or IO.FileAttributes.Directory
                _DInfo.Attributes = IO.FileAttributes.ReadOnly Or IO.FileAttributes.System Or IO.FileAttributes.Directory

                _DInfo.Attributes = IO.FileAttributes.ReadOnly Or IO.FileAttributes.Directory
                _DInfo.Refresh()
            Else
                MessageBox.Show("Selected path does not exist. Select another folder to change the icon.", "Invalid Path")
            End If

        Catch ex As Exception
            ' In the fallback, a failure to start the helper shows the message together with the
            ' temp icon path. That path is empty if the failure came before it was set.
            Try
                mduCodes.Settings.NewCommand(_SelectedPath, IconSourceType.DataBase, sender.Tag)
                Process.Start(My.Application.Info.DirectoryPath & "\ChangeIcon.exe")
            Catch exp As Exception
                MessageBox.Show(exp.Message & vbNewLine & _IconTemp, "Unable to change the Icon")
            End Try

        End Try
    End Sub

    ''' <summary>
    ''' Counts the change and sends the chosen ID as a DataBase command without touching any files.
    ''' All of the writing is left to the helper program.
    ''' </summary>
    Public Sub ChangeEval(ByVal sender As Object, ByVal e As EventArgs)
        Randomize()
        Settings.CountChange()
        Dim _SelectedPath = SelectedItemPaths.First
        Try
            mduCodes.Settings.NewCommand(_SelectedPath, IconSourceType.DataBase, sender.Tag)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Unable to change the Icon")
        End Try
    End Sub

    ''' <summary>
    ''' Opens a separate connection to the database at Settings.IconPath on each call, instead of
    ''' using _Connection. Rows(0) throws when no row matches ID.
    ''' </summary>
    Public Function _GetIcon(ByVal ID As Integer) As Byte()
        Dim _ConnSQL As New SQLiteConnection("Data Source=" & Settings.IconPath & ";Version=3")
        Dim _Dba As New SQLiteDataAdapter("Select * From tblIcons Where ID=" & ID, _ConnSQL)
        Dim _Table As New DataTable
        _Dba.Fill(_Table)
        _Dba.Dispose()
        _ConnSQL.Dispose()
        Return CType(_Table.Rows(0)("clmIcon"), Byte())
    End Function

#Region "MenuFunctions"
    ''' <summary>
    ''' Sends the application directory instead of the selected folder, since settings do not apply
    ''' to one folder.
    ''' </summary>
    Public Sub _Settings()
        mduCodes.Settings.NewCommand(My.Application.Info.DirectoryPath, IconSourceType.Settings, 0)
        MainMenu.Dispose()
    End Sub

    Public Sub _Library()
        mduCodes.Settings.NewCommand(SelectedItemPaths.First, IconSourceType.FromDB, 0)
        MainMenu.Dispose()
    End Sub
    Public Sub _CustomSource()
        mduCodes.Settings.NewCommand(SelectedItemPaths.First, IconSourceType.FromFile, 0)
        MainMenu.Dispose()
    End Sub

    Public Sub _SimpleIcon()
        mduCodes.Settings.NewCommand(SelectedItemPaths.First, IconSourceType.FromBasic, "0")
        MainMenu.Dispose()
    End Sub

    Public Sub _AdvancedIcon()
        mduCodes.Settings.NewCommand(SelectedItemPaths.First, IconSourceType.FromAdvanced, "0")
        MainMenu.Dispose()
    End Sub

    Public Sub _Windows()
        mduCodes.Settings.NewCommand(SelectedItemPaths.First, IconSourceType.FromWindows, "0")
        MainMenu.Dispose()
    End Sub

    ''' <summary>
    ''' Passes 12 with the cursor position recorded in MenuDirectory. For a right-click at (640,
    ''' 480), the third argument is "640;480".
    ''' </summary>
    Public Sub _OpenMenu()
        mduCodes.Settings.NewCommand(SelectedItemPaths.First, 12, _MousePos.X & ";" & _MousePos.Y)
        MainMenu.Dispose()
    End Sub

    Public Sub _QuickChange()
        mduCodes.Settings.NewCommand(SelectedItemPaths.First, IconSourceType.FromQuick, "0")
        MainMenu.Dispose()
    End Sub

    ''' <summary>
    ''' Only requests the background change through NewCommand. Removing a background is done
    ''' in-process by RemoveBackGround.
    ''' </summary>
    Public Sub _ChangeBackground()
        mduCodes.Settings.NewCommand(SelectedItemPaths.First, IconSourceType.ChangeBackground, 0)
        MainMenu.Dispose()
    End Sub

#End Region
End Class
