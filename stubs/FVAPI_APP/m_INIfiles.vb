' Stand-in for the maker's FVAPI_APP library, INI part: the Win32 private-profile functions
' (GetPrivateProfileString, WritePrivateProfileString, GetPrivateProfileInt) done in managed code.
' Rules kept from Win32: section and key names match without regard to case and are trimmed, a
' value is trimmed and loses one pair of surrounding quotes, a missing file reads as empty and is
' created on the first write, a Nothing value deletes the key and a Nothing key the section.
' A file that starts with a UTF-16 LE mark is read and rewritten as UTF-16 LE with the mark, a
' UTF-8 mark stays, anything else is UTF-8 without a mark. Comments and other lines are kept.
Namespace FVAPI_APP
    Public Module m_INIfiles

        ' The file's lines and the encoding to write them back with.
        Private Class IniText
            Public Lines As New List(Of String)
            Public Encoding As System.Text.Encoding = New System.Text.UTF8Encoding(False)
        End Class

        Private Function Load(ByVal FileName As String) As IniText
            Dim ini As New IniText
            If String.IsNullOrEmpty(FileName) OrElse Not System.IO.File.Exists(FileName) Then Return ini
            Dim data As Byte() = System.IO.File.ReadAllBytes(FileName)
            Dim text As String
            If data.Length >= 2 AndAlso data(0) = &HFF AndAlso data(1) = &HFE Then
                ini.Encoding = New System.Text.UnicodeEncoding(False, True)
                text = ini.Encoding.GetString(data, 2, data.Length - 2)
            ElseIf data.Length >= 3 AndAlso data(0) = &HEF AndAlso data(1) = &HBB AndAlso data(2) = &HBF Then
                ini.Encoding = New System.Text.UTF8Encoding(True)
                text = ini.Encoding.GetString(data, 3, data.Length - 3)
            Else
                text = ini.Encoding.GetString(data)
            End If
            ini.Lines.AddRange(text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf))
            ' The split leaves one empty entry after a final line break.
            If ini.Lines.Count > 0 AndAlso ini.Lines(ini.Lines.Count - 1) = "" Then ini.Lines.RemoveAt(ini.Lines.Count - 1)
            Return ini
        End Function

        Private Function Save(ByVal ini As IniText, ByVal FileName As String) As Boolean
            Try
                ' WriteAllText puts the encoding's mark first when it has one.
                System.IO.File.WriteAllText(FileName, String.Concat(ini.Lines.ConvertAll(Function(l) l & vbCrLf)), ini.Encoding)
                Return True
            Catch
                Return False
            End Try
        End Function

        Private Function SectionName(ByVal line As String) As String
            Dim t As String = line.Trim()
            If t.StartsWith("[") AndAlso t.IndexOf("]"c) > 0 Then Return t.Substring(1, t.IndexOf("]"c) - 1).Trim()
            Return Nothing
        End Function

        ' A key line is any other non-blank line that is not a comment; a line without "=" is a key
        ' without a value, as Win32 reads it.
        Private Function KeyName(ByVal line As String) As String
            Dim t As String = line.Trim()
            If t = "" OrElse t.StartsWith(";") OrElse SectionName(t) IsNot Nothing Then Return Nothing
            If t.Contains("=") Then Return t.Substring(0, t.IndexOf("="c)).Trim()
            Return t
        End Function

        ' First and past-the-last line of the first section with that name; first = -1 when absent.
        Private Sub FindSection(ByVal ini As IniText, ByVal Section As String, ByRef first As Integer, ByRef after As Integer)
            first = -1
            after = ini.Lines.Count
            For i As Integer = 0 To ini.Lines.Count - 1
                Dim name As String = SectionName(ini.Lines(i))
                If name Is Nothing Then Continue For
                If first >= 0 Then
                    after = i
                    Exit Sub
                End If
                If String.Equals(name, Section.Trim(), StringComparison.OrdinalIgnoreCase) Then first = i
            Next
        End Sub

        Private Function FindKey(ByVal ini As IniText, ByVal Section As String, ByVal Key As String) As Integer
            Dim first, after As Integer
            If Section Is Nothing OrElse Key Is Nothing Then Return -1
            FindSection(ini, Section, first, after)
            If first < 0 Then Return -1
            For i As Integer = first + 1 To after - 1
                If String.Equals(KeyName(ini.Lines(i)), Key.Trim(), StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Public Function ReadIni(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String, ByVal FileName As String) As String
            Dim ini As IniText = Load(FileName)
            Dim i As Integer = FindKey(ini, Section, Key)
            If i < 0 OrElse Not ini.Lines(i).Contains("=") Then Return DefaultValue
            Dim value As String = ini.Lines(i).Substring(ini.Lines(i).IndexOf("="c) + 1).Trim()
            If value.Length >= 2 AndAlso (value(0) = """"c OrElse value(0) = "'"c) AndAlso value(value.Length - 1) = value(0) Then
                value = value.Substring(1, value.Length - 2)
            End If
            Return value
        End Function

        ''' <summary>A value stored on one line with the two characters "\n" comes back with CR LF.</summary>
        Public Function ReadIniMultiString(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String, ByVal FileName As String) As String
            Dim value As String = ReadIni(Section, Key, DefaultValue, FileName)
            If value Is Nothing Then Return Nothing
            Return value.Replace("\n", vbCrLf)
        End Function

        Public Function WritePrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Boolean
            If lpAppName Is Nothing OrElse String.IsNullOrEmpty(lpFileName) Then Return False
            Dim ini As IniText = Load(lpFileName)
            Dim first, after As Integer
            FindSection(ini, lpAppName, first, after)
            If lpKeyName Is Nothing Then
                If first < 0 Then Return True
                ini.Lines.RemoveRange(first, after - first)
                Return Save(ini, lpFileName)
            End If
            Dim i As Integer = FindKey(ini, lpAppName, lpKeyName)
            If lpString Is Nothing Then
                If i < 0 Then Return True
                ini.Lines.RemoveAt(i)
                Return Save(ini, lpFileName)
            End If
            If i >= 0 Then
                ' The key keeps the spelling it had in the file.
                ini.Lines(i) = KeyName(ini.Lines(i)) & "=" & lpString
            ElseIf first < 0 Then
                If ini.Lines.Count > 0 AndAlso ini.Lines(ini.Lines.Count - 1).Trim() <> "" Then ini.Lines.Add("")
                ini.Lines.Add("[" & lpAppName & "]")
                ini.Lines.Add(lpKeyName & "=" & lpString)
            Else
                ' A new key goes after the section's last non-blank line.
                Dim at As Integer = after
                While at > first + 1 AndAlso ini.Lines(at - 1).Trim() = ""
                    at -= 1
                End While
                ini.Lines.Insert(at, lpKeyName & "=" & lpString)
            End If
            Return Save(ini, lpFileName)
        End Function

        ''' <summary>
        ''' Win32 rules: a missing or empty value gives the default; otherwise an optional sign and
        ''' the leading digits are read, and a value with no digits gives 0.
        ''' </summary>
        Public Function GetPrivateProfileInt(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer
            Dim value As String = ReadIni(lpAppName, lpKeyName, "", lpFileName)
            If value = "" Then Return nDefault
            Dim pos As Integer = 0
            Dim negative As Boolean = False
            If value(0) = "-"c OrElse value(0) = "+"c Then
                negative = (value(0) = "-"c)
                pos = 1
            End If
            Dim n As Long = 0
            While pos < value.Length AndAlso value(pos) >= "0"c AndAlso value(pos) <= "9"c
                ' Kept to 32 bits, which wrap as the Win32 conversion does.
                n = (n * 10 + AscW(value(pos)) - AscW("0"c)) And &HFFFFFFFFL
                pos += 1
            End While
            If negative Then n = (-n) And &HFFFFFFFFL
            Return BitConverter.ToInt32(BitConverter.GetBytes(n), 0)
        End Function

        Public Function IniKeyExists(ByVal Section As String, ByVal Key As String, ByVal FileName As String) As Boolean
            Return FindKey(Load(FileName), Section, Key) >= 0
        End Function

        Public Function IniSectionExists(ByVal Section As String, ByVal FileName As String) As Boolean
            Dim first, after As Integer
            If Section Is Nothing Then Return False
            FindSection(Load(FileName), Section, first, after)
            Return first >= 0
        End Function

    End Module
End Namespace
