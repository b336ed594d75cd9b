Partial Module ModuleUpgradeSettings

    ''' <summary>
    ''' Detect special keys, which indicates the obsolete ini file
    ''' </summary>
    ''' <returns>true if this version detected in the location provided as argument</returns>
    Public Function IsOldIni_8_3_1(ByVal path_IniFile As String) As Boolean
        ' VB Or runs every lookup even after a match; either key alone marks the old format.
        If IniKeyExists("Options", "ptty", path_IniFile) Or IniKeyExists("Options", "did-separator", path_IniFile) Then
            Return True
        End If

        ' Reached only when neither key exists; any one section suffices.
        If IniSectionExists("Mail2Fax_BuiltIn", path_IniFile) Or IniSectionExists("Route_Custom_BuiltIn", path_IniFile) Or IniSectionExists("RouteOut_Custom_BuiltIn", path_IniFile) Then
            Return True
        End If

        Return False
    End Function

End Module
