''' <summary>
''' Tells the shell that something changed, so that it redraws what shows it.
''' </summary>
Module mduRefresh

    Declare Sub SHChangeNotify Lib "shell32.dll" (ByVal wEventId As HChangeNotifyEventID, ByVal uFlags As HChangeNotifyFlags, ByVal dwItem1 As IntPtr, ByVal dwItem2 As IntPtr)

    Enum HChangeNotifyEventID
        SHCNE_ASSOCCHANGED = &H8000000
    End Enum

    Enum HChangeNotifyFlags
        SHCNF_IDLIST = 0
    End Enum

End Module
