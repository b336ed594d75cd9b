' Stand-in for the maker's FVAPI_APP library, helper part: small text helpers, the folder copy
' the Windows shell does (SHFileOperation) done in managed code, and opening a folder with the
' desktop's file manager.
Namespace FVAPI_APP
    Public Module m_MyFunctions

        ''' <summary>Appends Value to Text with Delimiter between them; no delimiter when Text is empty.</summary>
        Public Function AddUsingDelimiter(ByVal Value As String, ByVal Text As String, ByVal Delimiter As String) As String
            If String.IsNullOrEmpty(Text) Then Return Value
            Return Text & Delimiter & Value
        End Function

        ''' <summary>How many times Character occurs in Text.</summary>
        Public Function ChNum(ByVal Text As String, ByVal Character As String) As Integer
            If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(Character) Then Return 0
            Dim n As Integer = 0
            Dim pos As Integer = Text.IndexOf(Character, StringComparison.Ordinal)
            While pos >= 0
                n += 1
                pos = Text.IndexOf(Character, pos + Character.Length, StringComparison.Ordinal)
            End While
            Return n
        End Function

        ''' <summary>True for a non-empty text of the digits 0 to 9 only.</summary>
        Public Function IsItNumber(ByVal Text As String) As Boolean
            If String.IsNullOrEmpty(Text) Then Return False
            For Each c As Char In Text
                If c < "0"c OrElse c > "9"c Then Return False
            Next
            Return True
        End Function

        ''' <summary>The folder trimmed and without a trailing separator; a bare root ("C:\", "/") is kept.</summary>
        Public Function InCorrectDir(ByVal Folder As String) As String
            Dim s As String = If(Folder, "").Trim()
            While s.Length > 1 AndAlso (s.EndsWith("\") OrElse s.EndsWith("/")) AndAlso Not (s.Length = 3 AndAlso s(1) = ":"c)
                s = s.Substring(0, s.Length - 1)
            End While
            Return s
        End Function

        Private Sub CopyTree(ByVal source As String, ByVal target As String)
            System.IO.Directory.CreateDirectory(target)
            For Each f As String In System.IO.Directory.GetFiles(source)
                System.IO.File.Copy(f, System.IO.Path.Combine(target, System.IO.Path.GetFileName(f)), True)
            Next
            For Each d As String In System.IO.Directory.GetDirectories(source)
                CopyTree(d, System.IO.Path.Combine(target, System.IO.Path.GetFileName(d)))
            Next
        End Sub

        ''' <summary>
        ''' Copies the file or folder Source, under its own name, into TargetFolder, which is
        ''' created when absent; a folder is copied with everything in it and files already there
        ''' are overwritten. The shell flags are accepted and the copy always runs silently,
        ''' overwriting. A missing source copies nothing and gives False.
        ''' </summary>
        Public Function ShellCopyFileFolder(ByVal Source As String, ByVal TargetFolder As String, ByVal RenameOnCollision As Boolean, ByVal AllowUndo As Boolean, ByVal NoConfirmation As Boolean, ByVal NoErrorUI As Boolean, ByVal Silent As Boolean, ByVal NoConfirmMkDir As Boolean) As Boolean
            Dim src As String = InCorrectDir(Source)
            If src = "" OrElse String.IsNullOrEmpty(TargetFolder) Then Return False
            Try
                If System.IO.Directory.Exists(src) Then
                    CopyTree(src, System.IO.Path.Combine(TargetFolder, System.IO.Path.GetFileName(src)))
                ElseIf System.IO.File.Exists(src) Then
                    System.IO.Directory.CreateDirectory(TargetFolder)
                    System.IO.File.Copy(src, System.IO.Path.Combine(TargetFolder, System.IO.Path.GetFileName(src)), True)
                Else
                    Return False
                End If
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>Opens the folder with the desktop's opener; having none is no error.</summary>
        Public Sub ShellExplorerFolder(ByVal Folder As String)
            Try
                Dim opener As String = If(Environment.OSVersion.Platform = PlatformID.Unix, "xdg-open", "explorer.exe")
                Dim psi As New System.Diagnostics.ProcessStartInfo(opener, """" & Folder & """")
                psi.UseShellExecute = False
                System.Diagnostics.Process.Start(psi)
            Catch
            End Try
        End Sub

    End Module
End Namespace
