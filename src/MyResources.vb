' The images that the menus show. The art is missing, so each is a blank 16x16 placeholder, embedded
' in the assembly from Resources\.

Namespace My.Resources

    ''' <summary>
    ''' Each property below is set once, by the module's initializer, so every read of a property
    ''' returns the same shared Bitmap.
    ''' </summary>
    Friend Module Resources

        Private Function _Image(ByVal _Name As String) As Bitmap
            ' The manifest name is the bare image name plus .png, with no namespace in front, and
            ' the stream is left open because the Bitmap reads from it while it lives.
            Return New Bitmap(GetType(Resources).Assembly.GetManifestResourceStream(_Name & ".png"))
        End Function

        Friend ReadOnly Property Logo16 As Bitmap = _Image("Logo16")
        Friend ReadOnly Property Services_16px As Bitmap = _Image("Services_16px")
        Friend ReadOnly Property Open_16px As Bitmap = _Image("Open_16px")
        Friend ReadOnly Property icons8_windows_client_16 As Bitmap = _Image("icons8_windows_client_16")
        Friend ReadOnly Property Paint_Palette_16px As Bitmap = _Image("Paint_Palette_16px")
        Friend ReadOnly Property Edit_Image_16px As Bitmap = _Image("Edit_Image_16px")
        Friend ReadOnly Property Settings_16px As Bitmap = _Image("Settings_16px")
        Friend ReadOnly Property Metamorphose_16px As Bitmap = _Image("Metamorphose_16px")
        Friend ReadOnly Property Delete_16px As Bitmap = _Image("Delete_16px")
        Friend ReadOnly Property FullImage_16px As Bitmap = _Image("FullImage_16px")
        Friend ReadOnly Property Tiles_16px As Bitmap = _Image("Tiles_16px")

    End Module

End Namespace
