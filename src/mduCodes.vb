''' <summary>
''' The extension's settings, its queue of commands for the companion app ChangeIcon.exe, and the
''' removal of a folder's icon.
''' </summary>
Module mduCodes

    ''' <summary>
    ''' Settings.ini in the extension's folder, section [Settings], read and written through the
    ''' extension's own kernel32 declarations. A missing key gives its default.
    ''' </summary>
    Public Class Settings

        Private Shared ReadOnly Property _IniPath As String
            Get
                Return My.Application.Info.DirectoryPath & "\Settings.ini"
            End Get
        End Property

        Private Shared Function _Read(ByVal _Key As String, ByVal _Default As String) As String
            Dim _Value As New String(" "c, 1024)
            Dim _Length As Integer = FolderIconProMnu.GetPrivateProfileStringA("Settings", _Key, _Default, _Value, _Value.Length, _IniPath)
            Return _Value.Substring(0, _Length)
        End Function

        Public Shared ReadOnly Property Language As String
            Get
                Return _Read("Language", "English (en-US)")
            End Get
        End Property

        Public Shared ReadOnly Property IconPath As String
            Get
                Return _Read("IconPath", My.Application.Info.DirectoryPath & "\Icons.db")
            End Get
        End Property

        ''' <summary>
        ''' The staging folder that Change writes each new icon and its desktop.ini into.
        ''' </summary>
        Public Shared ReadOnly Property TempDirectory As String
            Get
                Return _Read("TempDirectory", My.Computer.FileSystem.SpecialDirectories.Temp & "\FolderIconPro")
            End Get
        End Property

        ''' <summary>
        ''' Adds one to the number of icon changes, the key Changes.
        ''' </summary>
        Public Shared Sub CountChange()
            FolderIconProMnu.WritePrivateProfileString("Settings", "Changes", CInt(Val(_Read("Changes", "0"))) + 1, _IniPath)
        End Sub

        ''' <summary>
        ''' Queues a command for ChangeIcon.exe: one line "folder|code|value" appended to Commands.txt
        ''' beside Settings.ini, oldest first. The codes are FolderIconProMnu.IconSourceType's values.
        ''' </summary>
        Public Shared Sub NewCommand(ByVal _Folder As String, ByVal _Code As Integer, ByVal _Value As String)
            File.AppendAllText(My.Application.Info.DirectoryPath & "\Commands.txt", _Folder & "|" & _Code & "|" & _Value & vbNewLine)
        End Sub

    End Class

    ''' <summary>
    ''' Takes the custom icon off the folder: the icon file that desktop.ini names, when it lies inside
    ''' the folder, and then desktop.ini.
    ''' </summary>
    Public Sub RemoveTheIcon(ByVal _SelectedPath As String)
        Try
            Try
                If FileIO.FileSystem.FileExists(_SelectedPath & "\desktop.ini") Then
                    ' Split at LF, so that CRLF and LF files alike give their lines. A CRLF line keeps
                    ' its CR, and the Trim calls are what absorb it.
                    Dim _lns() As String = FileIO.FileSystem.ReadAllText(_SelectedPath & "\desktop.ini").Split(ControlChars.Lf)
                    For X As Integer = 0 To _lns.Length - 1
                        If _lns(X).Trim.StartsWith("IconResource=") Then
                            Dim _IconKey As String = _lns(X).Replace("IconResource=", "")
                            ' For "Icon{421-1500}.ico,0", element 0 is the file name and the part
                            ' after the comma is the icon index.
                            Dim _IconPath() As String = _IconKey.Split(",")
                            ' Only icon files that resolve inside the selected folder are deleted.
                            ' The trailing separator, the one that GetFullPath gives, stops "C:\Foo"
                            ' from matching "C:\FooBar\a.ico". "Icon{1-2}.ico" is deleted, while
                            ' "..\a.ico" or "C:\Windows\a.ico" is skipped.
                            Dim _BaseFolder As String = Path.GetFullPath(_SelectedPath).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                            Dim _IconFull As String = Path.GetFullPath(_SelectedPath & "\" & _IconPath(0).Trim)
                            If _IconFull.StartsWith(_BaseFolder, StringComparison.OrdinalIgnoreCase) Then
                                FileIO.FileSystem.DeleteFile(_IconFull, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
                            End If
                        End If
                    Next

                End If
            Catch ex As Exception

            End Try
        Finally
            ' desktop.ini is deleted even when reading it or deleting the icon failed, so the
            ' folder always loses its custom settings.
            Try
                If FileIO.FileSystem.FileExists(_SelectedPath & "\desktop.ini") Then
                    FileIO.FileSystem.DeleteFile(_SelectedPath & "\desktop.ini", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
                End If
            Catch ex As Exception

            End Try
        End Try
    End Sub

End Module
