Namespace torriria.navigateur
''' <summary>
''' DISPID enumeration
''' </summary>

Public Enum DISPID
    ''' <summary>
    ''' Values must equal the browser control's event dispatch IDs; never renumber them.
    ''' </summary>
    NEWWINDOW2 = &HFB
    NAVIGATERROR = &H10F
End Enum
End Namespace
