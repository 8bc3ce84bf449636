' Stand-in for the maker's message library MSTech.Message, which is not to be had: it shows the text
' in a plain message box with the given buttons and returns the answer.

Namespace MSTech.Message

    Public Class Message

        Public Property Buttons As MessageBoxButtons

        Public Property Text As String

        Public Property Title As String

        Public Function Show() As DialogResult
            Return MessageBox.Show(Text, Title, Buttons)
        End Function

    End Class

End Namespace
