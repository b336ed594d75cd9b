' Stand-in for the maker's FVAPI_APP library, access part. The real functions give everyone full
' control through Windows access lists, which Mono does not have. Here DoFullAccessFileFolder
' gives everyone read and write (folders also execute) on the folder's tree through the Unix
' permission bits, and DoFullAccessRegistryEntry, whose Mono registry has no access lists at all,
' reports whether the key exists and opens for writing.
Namespace FVAPI_APP
    Public Module m_Authorization

        ''' <summary>RegistryPath is in the "MACHINE\SOFTWARE\..." form.</summary>
        Public Function DoFullAccessRegistryEntry(ByVal RegistryPath As String) As Boolean
            Const prefix As String = "MACHINE\"
            If RegistryPath Is Nothing OrElse Not RegistryPath.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Return False
            Try
                Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegistryPath.Substring(prefix.Length), True)
                    Return key IsNot Nothing
                End Using
            Catch
                Return False
            End Try
        End Function

        ''' <summary>False for a missing folder, or when some entry's permissions could not be set.</summary>
        Public Function DoFullAccessFileFolder(ByVal Folder As String) As Boolean
            If String.IsNullOrEmpty(Folder) OrElse Not System.IO.Directory.Exists(Folder) Then Return False
            ' Windows keeps its access lists, which this stand-in does not touch.
            If Environment.OSVersion.Platform <> PlatformID.Unix Then Return True
            Return OpenUp(Folder)
        End Function

        Private Function OpenUp(ByVal path As String) As Boolean
            Dim ok As Boolean = True
            Try
                Dim entry As Mono.Unix.UnixFileSystemInfo = Mono.Unix.UnixFileSystemInfo.GetFileSystemEntry(path)
                ' A symbolic link is left alone and not followed.
                If entry.IsSymbolicLink Then Return True
                Dim wanted As Mono.Unix.FileAccessPermissions = Mono.Unix.FileAccessPermissions.UserReadWriteExecute Or Mono.Unix.FileAccessPermissions.GroupRead Or Mono.Unix.FileAccessPermissions.GroupWrite Or Mono.Unix.FileAccessPermissions.OtherRead Or Mono.Unix.FileAccessPermissions.OtherWrite
                If entry.IsDirectory Then
                    wanted = Mono.Unix.FileAccessPermissions.AllPermissions
                Else
                    wanted = wanted And Not Mono.Unix.FileAccessPermissions.UserExecute
                End If
                If (entry.FileAccessPermissions And wanted) <> wanted Then entry.FileAccessPermissions = entry.FileAccessPermissions Or wanted
                If entry.IsDirectory Then
                    For Each child As String In System.IO.Directory.GetFileSystemEntries(path)
                        ok = OpenUp(child) And ok
                    Next
                End If
            Catch
                ok = False
            End Try
            Return ok
        End Function

    End Module
End Namespace
