' Reports whether a name exactly and case-sensitively equals the Name of any culture in
' CultureTypes.AllCultures, scanning them all on each call.
Imports System.Globalization

Module ModuleFilenameTemplates

    Public Function IsCultureExists(name As String) As Boolean
        Dim cultureInfos As CultureInfo() = CultureInfo.GetCultures(CultureTypes.AllCultures)
        For Each info As CultureInfo In cultureInfos
            If info.Name.Equals(name) Then
                Return True
            End If
        Next
        Return False
    End Function

End Module
