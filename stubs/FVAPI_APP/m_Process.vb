' Stand-in for the maker's FVAPI_APP library, process part: the administrator check and the
' restart of the program with raised rights. On Unix the administrator is root (geteuid() = 0),
' and raising rights goes through "sudo -n", which fails instead of asking, so a user who can't
' be raised gets no endless restarts.
Namespace FVAPI_APP
    Public Module m_Process

        <DllImport("libc", EntryPoint:="geteuid")>
        Private Function geteuid() As UInteger
        End Function

        Private ReadOnly Property IsUnix As Boolean
            Get
                Return Environment.OSVersion.Platform = PlatformID.Unix OrElse Environment.OSVersion.Platform = PlatformID.MacOSX
            End Get
        End Property

        Public Function IsAdministrator() As Boolean
            If IsUnix Then Return geteuid() = 0UI
            Dim principal As New System.Security.Principal.WindowsPrincipal(System.Security.Principal.WindowsIdentity.GetCurrent())
            Return principal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
        End Function

        Private Function Quote(ByVal s As String) As String
            If s <> "" AndAlso s.IndexOfAny(New Char() {" "c, """"c, ControlChars.Tab}) < 0 Then Return s
            Return """" & s.Replace("""", "\""") & """"
        End Function

        ''' <summary>
        ''' Starts FileName again with Arguments (through mono for a .exe on Unix, and through sudo
        ''' when RunAsAdministrator), then ends this process. A start that fails also just ends it.
        ''' </summary>
        Public Sub ExecuteProcessAndExit(ByVal FileName As String, ByVal WindowStyle As System.Diagnostics.ProcessWindowStyle, ByVal Arguments As String, ByVal RunAsAdministrator As Boolean)
            Try
                Dim psi As System.Diagnostics.ProcessStartInfo
                If IsUnix Then
                    Dim command As String = FileName
                    Dim args As String = If(Arguments, "")
                    If FileName.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then
                        command = "mono"
                        args = (Quote(FileName) & " " & args).Trim()
                    End If
                    If RunAsAdministrator Then
                        args = ("-n " & Quote(command) & " " & args).Trim()
                        command = "sudo"
                    End If
                    psi = New System.Diagnostics.ProcessStartInfo(command, args)
                    psi.UseShellExecute = False
                Else
                    psi = New System.Diagnostics.ProcessStartInfo(FileName, If(Arguments, ""))
                    psi.UseShellExecute = True
                    psi.WindowStyle = WindowStyle
                    If RunAsAdministrator Then psi.Verb = "runas"
                End If
                System.Diagnostics.Process.Start(psi)
            Catch
            End Try
            Environment.Exit(0)
        End Sub

    End Module
End Namespace
