Module mduImage

    ''' <summary>
    ''' The image that the bytes of an image file (an icon from tblIcons, say) hold. The stream stays
    ''' open, as the Image needs it for its lifetime.
    ''' </summary>
    Public Function _I_ImageFromByte(ByVal _Byte As Byte()) As Image
        Return Image.FromStream(New MemoryStream(_Byte))
    End Function

End Module
