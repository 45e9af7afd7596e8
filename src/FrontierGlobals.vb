''' <summary>
''' Holds one process-wide Boolean flag that starts False and is shared by the whole program.
''' </summary>
Public Module FrontierGlobals
    Public ShownBlockedActWarning As Boolean = False
End Module
