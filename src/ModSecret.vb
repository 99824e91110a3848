Public Module ModSecret

    ''' <summary>
    ''' Whether this build forbids downloading Minecraft and modpacks. This build does not.
    ''' </summary>
    Public Const RestrictMcDownload As Boolean = False

End Module
