' Stand-in for the maker's FVAPI_APP library, registry part, over Microsoft.Win32.Registry (Mono
' keeps HKEY_LOCAL_MACHINE in files of its own). A handle is HKEY_LOCAL_MACHINE or one that
' RegCreateKeyEx handed out. The trailing View32/View64 Booleans choose a 32- or 64-bit registry
' view on Windows; Mono has no views, so they are accepted and ignored.
' RegistrySaveKey writes a key's whole tree to a text file of this stand-in's own format (not the
' Win32 hive format); RegistryRestoreKey reads it back and replaces the key's content.
Namespace FVAPI_APP
    Public Module m_Reestr
        Public ReadOnly HKEY_LOCAL_MACHINE As IntPtr = New IntPtr(&H80000002)

        Public Structure SECURITY_ATTRIBUTES
            Public nLength As Integer
            Public lpSecurityDescriptor As IntPtr
            Public bInheritHandle As Boolean
        End Structure

        Private Const ERROR_SUCCESS As Integer = 0
        Private Const ERROR_FILE_NOT_FOUND As Integer = 2
        Private Const ERROR_ACCESS_DENIED As Integer = 5
        Private Const ERROR_INVALID_HANDLE As Integer = 6
        Private Const SAVE_HEADER As String = "FVAPI_APP registry key v1"

        ' Keys opened by RegCreateKeyEx, by the handle given out for them.
        Private ReadOnly OpenKeys As New Dictionary(Of IntPtr, Microsoft.Win32.RegistryKey)
        Private NextHandle As Integer = &H1000

        Private Function RootKey(ByVal hKey As IntPtr) As Microsoft.Win32.RegistryKey
            If hKey = HKEY_LOCAL_MACHINE Then Return Microsoft.Win32.Registry.LocalMachine
            SyncLock OpenKeys
                If OpenKeys.ContainsKey(hKey) Then Return OpenKeys(hKey)
            End SyncLock
            Throw New ArgumentException("Unknown registry handle.", "hKey")
        End Function

        Private Function OpenKey(ByVal hKey As IntPtr, ByVal SubKey As String, ByVal writable As Boolean) As Microsoft.Win32.RegistryKey
            Try
                Return RootKey(hKey).OpenSubKey(If(SubKey, ""), writable)
            Catch
                Return Nothing
            End Try
        End Function

        Public Function GetRegValue(ByVal hKey As IntPtr, ByVal SubKey As String, ByVal ValueName As String, ByVal DefaultValue As String, ByVal View32 As Boolean, ByVal View64 As Boolean) As String
            Using key As Microsoft.Win32.RegistryKey = OpenKey(hKey, SubKey, False)
                If key Is Nothing Then Return DefaultValue
                Dim value As Object = key.GetValue(ValueName, Nothing, Microsoft.Win32.RegistryValueOptions.DoNotExpandEnvironmentNames)
                If value Is Nothing Then Return DefaultValue
                ' A DWORD reads as the unsigned number Win32 stores.
                If TypeOf value Is Integer Then Return BitConverter.ToUInt32(BitConverter.GetBytes(CInt(value)), 0).ToString()
                If TypeOf value Is String() Then Return String.Join(vbNullChar, CType(value, String()))
                If TypeOf value Is Byte() Then Return BitConverter.ToString(CType(value, Byte())).Replace("-", "")
                Return value.ToString()
            End Using
        End Function

        ' Renames a value keeping its data and kind. A missing key or value changes nothing.
        Private Function RenameValue(ByVal hKey As IntPtr, ByVal SubKey As String, ByVal OldName As String, ByVal NewName As String) As Boolean
            Using key As Microsoft.Win32.RegistryKey = OpenKey(hKey, SubKey, True)
                If key Is Nothing Then Return False
                Dim value As Object = key.GetValue(OldName, Nothing, Microsoft.Win32.RegistryValueOptions.DoNotExpandEnvironmentNames)
                If value Is Nothing Then Return False
                If String.Equals(OldName, NewName, StringComparison.OrdinalIgnoreCase) Then Return True
                Try
                    key.SetValue(NewName, value, key.GetValueKind(OldName))
                    key.DeleteValue(OldName, False)
                    Return True
                Catch
                    Return False
                End Try
            End Using
        End Function

        Public Function RenameRegValue(ByVal hKey As IntPtr, ByVal SubKey As String, ByVal OldName As String, ByVal NewName As String, ByVal View32 As Boolean, ByVal View64 As Boolean) As Boolean
            Return RenameValue(hKey, SubKey, OldName, NewName)
        End Function

        Public Function RenameRegValueDWORD(ByVal hKey As IntPtr, ByVal SubKey As String, ByVal OldName As String, ByVal NewName As String, ByVal View32 As Boolean, ByVal View64 As Boolean) As Boolean
            Return RenameValue(hKey, SubKey, OldName, NewName)
        End Function

        ''' <summary>Deletes the key with all its subkeys and values: 0 when done, 2 when absent.</summary>
        Public Function SHDeleteKey(ByVal hKey As IntPtr, ByVal SubKey As String) As Integer
            Using key As Microsoft.Win32.RegistryKey = OpenKey(hKey, SubKey, False)
                If key Is Nothing Then Return ERROR_FILE_NOT_FOUND
            End Using
            Try
                RootKey(hKey).DeleteSubKeyTree(SubKey)
                Return ERROR_SUCCESS
            Catch
                ' Any failure of the tree delete is reported as ERROR_ACCESS_DENIED in this stub,
                ' whereas Win32 SHDeleteKey returns the error code that actually occurred.
                Return ERROR_ACCESS_DENIED
            End Try
        End Function

        Public Function IsRegistryKeyExists(ByVal hKey As IntPtr, ByVal SubKey As String, ByVal View32 As Boolean, ByVal View64 As Boolean) As Boolean
            Using key As Microsoft.Win32.RegistryKey = OpenKey(hKey, SubKey, False)
                Return key IsNot Nothing
            End Using
        End Function

        ' Names and data are written with \ escapes so that a tab or line break in them can't break
        ' the tab-separated lines.
        Private Function Esc(ByVal s As String) As String
            Return s.Replace("\", "\\").Replace(vbTab, "\t").Replace(vbCr, "\r").Replace(vbLf, "\n")
        End Function

        Private Function Unesc(ByVal s As String) As String
            Dim sb As New System.Text.StringBuilder
            Dim i As Integer = 0
            While i < s.Length
                If s(i) = "\"c AndAlso i + 1 < s.Length Then
                    i += 1
                    Select Case s(i)
                        Case "t"c : sb.Append(vbTab)
                        Case "r"c : sb.Append(vbCr)
                        Case "n"c : sb.Append(vbLf)
                        Case Else : sb.Append(s(i))
                    End Select
                Else
                    sb.Append(s(i))
                End If
                i += 1
            End While
            Return sb.ToString()
        End Function

        ' "K <path>" opens a key relative to the saved one, and each "V <name> <kind> <data>" after
        ' it is one of that key's values. A multi-string's data is each item preceded by a tab.
        Private Sub SaveTree(ByVal key As Microsoft.Win32.RegistryKey, ByVal path As String, ByVal lines As List(Of String))
            lines.Add("K" & vbTab & Esc(path))
            For Each name As String In key.GetValueNames()
                Dim kind As Microsoft.Win32.RegistryValueKind = key.GetValueKind(name)
                Dim value As Object = key.GetValue(name, Nothing, Microsoft.Win32.RegistryValueOptions.DoNotExpandEnvironmentNames)
                Dim data As String
                Select Case kind
                    Case Microsoft.Win32.RegistryValueKind.Binary
                        data = BitConverter.ToString(CType(value, Byte())).Replace("-", "")
                    Case Microsoft.Win32.RegistryValueKind.MultiString
                        data = String.Concat(Array.ConvertAll(Of String, String)(CType(value, String()), Function(item) vbTab & Esc(item)))
                    Case Else
                        data = Esc(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                End Select
                lines.Add("V" & vbTab & Esc(name) & vbTab & kind.ToString() & vbTab & data)
            Next
            For Each subName As String In key.GetSubKeyNames()
                Using subKey As Microsoft.Win32.RegistryKey = key.OpenSubKey(subName)
                    If subKey IsNot Nothing Then SaveTree(subKey, If(path = "", subName, path & "\" & subName), lines)
                End Using
            Next
        End Sub

        Public Function RegistrySaveKey(ByVal hKey As IntPtr, ByVal SubKey As String, ByVal FileName As String, ByVal Flags As Integer, ByVal View32 As Boolean, ByVal View64 As Boolean) As Boolean
            Using key As Microsoft.Win32.RegistryKey = OpenKey(hKey, SubKey, False)
                If key Is Nothing Then Return False
                Dim lines As New List(Of String) From {SAVE_HEADER}
                Try
                    SaveTree(key, "", lines)
                    System.IO.File.WriteAllLines(FileName, lines, New System.Text.UTF8Encoding(False))
                    Return True
                Catch
                    Return False
                End Try
            End Using
        End Function

        Private Function ParseValue(ByVal kind As Microsoft.Win32.RegistryValueKind, ByVal data As String) As Object
            Select Case kind
                Case Microsoft.Win32.RegistryValueKind.DWord
                    Return Integer.Parse(data, Globalization.CultureInfo.InvariantCulture)
                Case Microsoft.Win32.RegistryValueKind.QWord
                    Return Long.Parse(data, Globalization.CultureInfo.InvariantCulture)
                Case Microsoft.Win32.RegistryValueKind.Binary
                    Dim bytes(data.Length \ 2 - 1) As Byte
                    For i As Integer = 0 To bytes.Length - 1
                        bytes(i) = Convert.ToByte(data.Substring(i * 2, 2), 16)
                    Next
                    Return bytes
                Case Microsoft.Win32.RegistryValueKind.MultiString
                    If data = "" Then Return New String() {}
                    Return Array.ConvertAll(Of String, String)(data.Substring(1).Split(ControlChars.Tab), Function(item) Unesc(item))
                Case Else
                    Return Unesc(data)
            End Select
        End Function

        ''' <summary>
        ''' Replaces the key's content with the tree saved in the file: subkeys and values not in the
        ''' file are gone afterwards. A file that is missing or not in the saved format changes
        ''' nothing and gives False.
        ''' </summary>
        Public Function RegistryRestoreKey(ByVal hKey As IntPtr, ByVal SubKey As String, ByVal FileName As String, ByVal View32 As Boolean, ByVal View64 As Boolean) As Boolean
            Dim lines As String()
            Try
                lines = System.IO.File.ReadAllLines(FileName, System.Text.Encoding.UTF8)
            Catch
                Return False
            End Try
            If lines.Length = 0 OrElse lines(0) <> SAVE_HEADER Then Return False
            Try
                Dim root As Microsoft.Win32.RegistryKey = RootKey(hKey)
                If IsRegistryKeyExists(hKey, SubKey, View32, View64) Then root.DeleteSubKeyTree(SubKey)
                Using target As Microsoft.Win32.RegistryKey = root.CreateSubKey(SubKey)
                    Dim current As Microsoft.Win32.RegistryKey = Nothing
                    For n As Integer = 1 To lines.Length - 1
                        Dim parts As String() = lines(n).Split(New Char() {ControlChars.Tab}, 4)
                        If parts(0) = "K" Then
                            If current IsNot Nothing AndAlso current IsNot target Then current.Dispose()
                            Dim path As String = Unesc(parts(1))
                            current = If(path = "", target, target.CreateSubKey(path))
                        ElseIf parts(0) = "V" AndAlso current IsNot Nothing AndAlso parts.Length = 4 Then
                            Dim kind As Microsoft.Win32.RegistryValueKind = CType([Enum].Parse(GetType(Microsoft.Win32.RegistryValueKind), parts(2)), Microsoft.Win32.RegistryValueKind)
                            current.SetValue(Unesc(parts(1)), ParseValue(kind, parts(3)), kind)
                        End If
                    Next
                    If current IsNot Nothing AndAlso current IsNot target Then current.Dispose()
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Opens the key, creating it when absent, and hands back a handle for it in phkResult;
        ''' lpdwDisposition is 1 when it was created and 2 when it existed.
        ''' </summary>
        Public Function RegCreateKeyEx(ByVal hKey As IntPtr, ByVal lpSubKey As String, ByVal Reserved As Integer, ByVal lpClass As String, ByVal dwOptions As Integer, ByVal samDesired As Integer, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, ByRef phkResult As IntPtr, ByRef lpdwDisposition As Integer) As Integer
            phkResult = IntPtr.Zero
            Try
                Dim existed As Boolean = IsRegistryKeyExists(hKey, lpSubKey, False, False)
                ' CreateSubKey always opens the key writable, so samDesired, dwOptions, lpClass,
                ' Reserved and lpSecurityAttributes are ignored in this stub, while in Win32
                ' samDesired limits what the returned handle may do and REG_OPTION_VOLATILE in
                ' dwOptions makes a key that is lost at restart.
                Dim key As Microsoft.Win32.RegistryKey = RootKey(hKey).CreateSubKey(lpSubKey)
                SyncLock OpenKeys
                    NextHandle += 4
                    phkResult = New IntPtr(NextHandle)
                    OpenKeys(phkResult) = key
                End SyncLock
                lpdwDisposition = If(existed, 2, 1)
                Return ERROR_SUCCESS
            Catch ex As ArgumentException
                ' Only HKEY_LOCAL_MACHINE and handles handed out here are known to RootKey, so
                ' another predefined root such as HKEY_CURRENT_USER gives ERROR_INVALID_HANDLE in
                ' this stub, where Win32 accepts it.
                Return ERROR_INVALID_HANDLE
            Catch
                Return ERROR_ACCESS_DENIED
            End Try
        End Function

        Public Function RegCloseKey(ByVal hKey As IntPtr) As Integer
            If hKey = HKEY_LOCAL_MACHINE Then Return ERROR_SUCCESS
            SyncLock OpenKeys
                If Not OpenKeys.ContainsKey(hKey) Then Return ERROR_INVALID_HANDLE
                OpenKeys(hKey).Dispose()
                OpenKeys.Remove(hKey)
            End SyncLock
            Return ERROR_SUCCESS
        End Function
    End Module
End Namespace
