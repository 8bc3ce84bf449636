' Plays Explorer's part for the folder menu, and no more: it takes folder paths on its command line,
' and a right-click in its window shows the menu that FolderIconProMnu builds for them.
Module Program

    Sub Main(ByVal _Paths As String())
        Dim _Window As New Form With {.Text = "Explorer: " & String.Join(", ", _Paths), .Width = 640, .Height = 400}
        AddHandler _Window.MouseUp,
            Sub(sender As Object, e As MouseEventArgs)
                If e.Button = MouseButtons.Right Then
                    Dim _Menu As ContextMenuStrip = New FolderIconProMnu.FolderIconProMnu().ShowMenu(_Paths)
                    If _Menu IsNot Nothing Then
                        _Menu.Show(Control.MousePosition)
                    End If
                End If
            End Sub
        ' An exception from a clicked item is reported and the window stays, as Explorer stays.
        AddHandler Application.ThreadException, Sub(sender, e) Console.Error.WriteLine(e.Exception)
        Application.Run(_Window)
    End Sub

End Module
