''' <summary>
''' Exposes the application name as a constant usable anywhere in the project.
''' </summary>
Module GlobalUtil
    Public Const NOM_APPLI As String = "Prisalia"    
End Module
