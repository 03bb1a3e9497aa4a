Module AppPaths

    ''' <summary>
    ''' Points to updateversion.xml in the executable's folder; StartupPath lacks a trailing
    ''' backslash.
    ''' </summary>
    Public StartupFilePath As String = Application.StartupPath & "\updateversion.xml"
End Module
