' Stand-in for SharpShell, which registers a context-menu class with Explorer through COM. There is
' no Explorer and no COM here: ShowMenu plays Explorer's part when it right-clicks the selected items.

Namespace SharpShell.Attributes

    Public Enum AssociationType
        Directory
    End Enum

    ''' <summary>
    ''' Names the kind of shell item that the menu is registered for.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=True)>
    Public Class COMServerAssociationAttribute
        Inherits Attribute

        Public Sub New(ByVal _Type As AssociationType)
        End Sub
    End Class

End Namespace

Namespace SharpShell.SharpContextMenu

    Public MustInherit Class SharpContextMenu

        Public Property SelectedItemPaths As IEnumerable(Of String)

        Protected MustOverride Function CanShowMenu() As Boolean

        Protected MustOverride Function CreateMenu() As ContextMenuStrip

        ''' <summary>
        ''' What Explorer does on a right-click: hands over the selected paths, asks whether the menu
        ''' shows and then asks for it. Returns Nothing when there is no menu.
        ''' </summary>
        Public Function ShowMenu(ByVal _Paths As IEnumerable(Of String)) As ContextMenuStrip
            SelectedItemPaths = _Paths.ToList
            If Not CanShowMenu() Then
                Return Nothing
            End If
            Return CreateMenu()
        End Function

    End Class

End Namespace
