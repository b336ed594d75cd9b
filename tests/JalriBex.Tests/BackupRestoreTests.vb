''' <summary>
''' A temp data folder and backup location for one test, the program's settings pointed at them,
''' and the console's registry keys as they were before the test, put back on Dispose.
''' </summary>
Friend NotInheritable Class WizardSandbox
    Implements IDisposable

    ''' <summary>
    ''' Registry path under HKEY_LOCAL_MACHINE that Key, KeyExists and the other test classes prefix
    ''' to their subkeys; the Keys list below is built from it.
    ''' </summary>
    Public Const KeyBase As String = "SOFTWARE\SolmeNex\T38Console"
    ''' <summary>
    ''' A new GUID in "N" form (32 hex digits, no hyphens) for each sandbox keeps tests from sharing
    ''' a folder, and Dispose deletes this whole tree.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "jalribex-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The constructor points both path_App and path_AppData here, so the wizard reads the install
    ''' and writes restores in the same folder unless a test repoints path_AppData.
    ''' </summary>
    Public ReadOnly Data As String = Path.Combine(Root, "data")
    ''' <summary>
    ''' Tests pass this to the wizard as the backup location, so each backup is a sibling of the
    ''' data folder under Root.
    ''' </summary>
    Public ReadOnly Location As String = Path.Combine(Root, "backups")
    ' The three keys the wizard works on, and their parents, which are removed only when the test
    ' made them and left them empty: other test runs on this machine may be using them.
    Private Shared ReadOnly Keys As String() = {KeyBase & "\IncomingMethods", KeyBase & "\OutgoingMethods", KeyBase & "\Mail2Fax", KeyBase, "SOFTWARE\SolmeNex"}
    ''' <summary>
    ''' Entries stay Nothing unless the constructor saved that key to a file, and Dispose uses this
    ''' to choose between restoring and deleting; only indexes 0 to 2 are ever filled.
    ''' </summary>
    Private ReadOnly saved As String() = New String(Keys.Length - 1) {}
    ''' <summary>
    ''' This is filled when the instance is created, before the constructor body runs, which needs
    ''' it to decide what to save; Dispose checks it again to remove only keys the test created.
    ''' </summary>
    Private ReadOnly existed As Boolean() = Array.ConvertAll(Keys, Function(k) m_Reestr.IsRegistryKeyExists(m_Reestr.HKEY_LOCAL_MACHINE, k, False, True))
    ''' <summary>
    ''' Global settings are captured here and put back in Dispose, so a test that changes them,
    ''' including RU_version, does not affect later tests.
    ''' </summary>
    Private ReadOnly oldApp As String = JalriBex.ModuleAppSettings.path_App
    Private ReadOnly oldAppData As String = JalriBex.ModuleAppSettings.path_AppData
    Private ReadOnly oldRU As Boolean = JalriBex.ModuleAppSettings.RU_version

    Public Sub New()
        Directory.CreateDirectory(Data)
        Directory.CreateDirectory(Location)
        ' Only the three working keys are saved; the two parent keys are never saved, only deleted
        ' later if the test created them.
        For i As Integer = 0 To 2
            If Not existed(i) Then Continue For
            ' The saved files are named saved-key0 to saved-key2 and live under Root, so Dispose's
            ' folder delete removes them too.
            saved(i) = Path.Combine(Root, "saved-key" & i.ToString())
            ' The save must succeed, or the test stops before it changes the registry.
            Assert.True(m_Reestr.RegistrySaveKey(m_Reestr.HKEY_LOCAL_MACHINE, Keys(i), saved(i), 0, False, True))
        Next
        JalriBex.ModuleAppSettings.path_App = Data
        JalriBex.ModuleAppSettings.path_AppData = Data
        ' ModuleWizard.params is shared static state, so a fresh WizardOptions keeps one test's
        ' backup and restore flags from reaching another.
        JalriBex.ModuleWizard.params = New JalriBex.ModuleWizard.WizardOptions()
    End Sub

    ''' <summary>Writes the text to a file under Root, creating its folder; lines end with CR LF.</summary>
    Public Function Write(ByVal relative As String, ByVal ParamArray lines As String()) As String
        ' The relative path may use "/" between folders; on Linux a backslash stays part of the
        ' file name, so "data/log\solmenex.mdb" is one file in data.
        Dim full As String = Path.Combine(Root, relative)
        Directory.CreateDirectory(Path.GetDirectoryName(full))
        ' Every line, including the last, ends with CR LF: Write(f, "x", "y") writes "x", CR LF,
        ' "y", CR LF. This is why the database check expects "db" followed by vbCrLf.
        File.WriteAllText(full, String.Join(vbCrLf, lines) & vbCrLf)
        Return full
    End Function

    ''' <summary>Opens (creating) a key under the console's key, for the test's own setup and checks.</summary>
    Public Shared Function Key(ByVal subKey As String) As Microsoft.Win32.RegistryKey
        ' CreateSubKey also creates any missing parent keys and returns the key open for writing,
        ' so callers dispose it with Using.
        Return Microsoft.Win32.Registry.LocalMachine.CreateSubKey(KeyBase & "\" & subKey)
    End Function

    Public Shared Function KeyExists(ByVal subKey As String) As Boolean
        ' OpenSubKey gives Nothing for a missing key, and Using accepts Nothing, so absence just
        ' returns False.
        Using k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(KeyBase & "\" & subKey)
            Return k IsNot Nothing
        End Using
    End Function

    ''' <summary>The octal permission bits of the paths, as stat prints them.</summary>
    Public Shared Function Modes(ByVal ParamArray paths As String()) As String
        ' stat -c %a prints each path's mode in octal, one per line and in argument order; every
        ' path is put in double quotes so names with spaces stay single arguments.
        Dim psi As New System.Diagnostics.ProcessStartInfo("stat", "-c %a """ & String.Join(""" """, paths) & """")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Using p As System.Diagnostics.Process = System.Diagnostics.Process.Start(psi)
            ' Output is read to the end before WaitForExit, so a full output pipe cannot leave
            ' stat waiting forever.
            Dim text As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' Output such as "777", LF, "666", LF becomes "777 666", because the empty entry after
            ' the last LF is dropped.
            Return String.Join(" ", text.Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries))
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For i As Integer = 0 To Keys.Length - 1
            ' A saved key is restored from its file, replacing whatever the test left there.
            If saved(i) IsNot Nothing Then
                m_Reestr.RegistryRestoreKey(m_Reestr.HKEY_LOCAL_MACHINE, Keys(i), saved(i), False, True)
            ElseIf i < 3 AndAlso Not existed(i) Then
                m_Reestr.SHDeleteKey(m_Reestr.HKEY_LOCAL_MACHINE, Keys(i))
            ElseIf Not existed(i) Then
                Using k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Keys(i))
                    ' Continue For leaves the Using block, which still disposes k before the next
                    ' key.
                    If k Is Nothing OrElse k.SubKeyCount > 0 OrElse k.ValueCount > 0 Then Continue For
                End Using
                ' The False argument means no exception is raised if the key has already gone.
                Microsoft.Win32.Registry.LocalMachine.DeleteSubKey(Keys(i), False)
            End If
        Next
        JalriBex.ModuleAppSettings.path_App = oldApp
        JalriBex.ModuleAppSettings.path_AppData = oldAppData
        JalriBex.ModuleAppSettings.RU_version = oldRU
        ' params is reset again so the wizard state this test left behind does not reach the next
        ' test.
        JalriBex.ModuleWizard.params = New JalriBex.ModuleWizard.WizardOptions()
        Try
            ' Any error during the delete is swallowed, so files still in use are left in the temp
            ' folder instead of failing the test.
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub
End Class

''' <summary>
''' Each test builds its own WizardSandbox, drives ModuleWizard through its static params, and
''' checks the files and keys on disk.
''' </summary>
Public Class BackupRestoreTests

    ' A 9.1.1 data folder holding every item the wizard backs up, and the three registry keys.
    Private Shared Sub FillInstall(ByVal box As WizardSandbox)
        ' Both fax folders here are old paths; the restore test checks that they do not replace
        ' the fax folders set on the restoring machine.
        box.Write("data/settings.ini", "[Options]", "displayname=Office fax", "sip-fax-inboxpath=/srv/old/fax", "[Send]", "SendPath=/srv/old/faxout")
        box.Write("data/EmailTemplates.ini", "[EmailTempl_IncomingFax]", "SubjectOK=New fax")
        box.Write("data/Language/ru-RU/T38Backup.ini", "[Form_Main]", "Caption=Мастер")
        ' The program names the database "log\solmenex.mdb": on Linux that is one file name.
        box.Write("data/log\solmenex.mdb", "db")
        box.Write("data/fax/in.tif", "in")
        ' The nested sub folder shows that folders are copied with all their levels.
        box.Write("data/faxout/sub/out.tif", "out")
        box.Write("data/audioout/msg.wav", "wav")
        ' Each key gets an Email\1 subkey with a value, so each one has content to back up as a
        ' _conf.dat file.
        For Each name As String In {"IncomingMethods", "OutgoingMethods", "Mail2Fax"}
            Using k As Microsoft.Win32.RegistryKey = WizardSandbox.Key(name & "\Email\1")
                k.SetValue("Name", name)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub BackupAll_SavesEveryItemButNoLicence()
        Using box As New WizardSandbox()
            FillInstall(box)
            JalriBex.ModuleWizard.params.m_backup.m_location = box.Location
            JalriBex.ModuleWizard.params.m_backup.m_folder = "full"
            JalriBex.ModuleWizard.params.m_backup.m_save_All = True

            JalriBex.ModuleWizard.Action_Backup()

            Dim backupFolder As String = Path.Combine(box.Location, "full")
            ' In the backup the database sits at the top level as solmenex.mdb, each key becomes
            ' <name>_conf.dat, and the data folders keep their layout.
            For Each f As String In {"settings.ini", "EmailTemplates.ini", "Language/ru-RU/T38Backup.ini", "solmenex.mdb", "fax/in.tif", "faxout/sub/out.tif", "audioout/msg.wav", "IncomingMethods_conf.dat", "OutgoingMethods_conf.dat", "Mail2Fax_conf.dat"}
                Assert.True(File.Exists(Path.Combine(backupFolder, f)), f)
            Next
            ' The copy keeps the bytes written by Write, including the trailing CR LF.
            Assert.Equal("db" & vbCrLf, File.ReadAllText(Path.Combine(backupFolder, "solmenex.mdb")))
            ' All includes the licence, but the licence DLL has no key to give.
            Assert.False(File.Exists(Path.Combine(backupFolder, "License.ini")))
        End Using
    End Sub

    <Fact>
    Public Sub BackupChosen_SavesOnlyThoseItems()
        Using box As New WizardSandbox()
            FillInstall(box)
            JalriBex.ModuleWizard.params.m_backup.m_location = box.Location
            JalriBex.ModuleWizard.params.m_backup.m_folder = "part"
            ' The Settings flag brings settings.ini, EmailTemplates.ini and the Language folder,
            ' as the expected list shows.
            JalriBex.ModuleWizard.params.m_backup.m_save_Settings = True
            JalriBex.ModuleWizard.params.m_backup.m_save_OutgoingMethods = True

            JalriBex.ModuleWizard.Action_Backup()

            Dim names As New List(Of String)
            ' GetFileSystemEntries lists both files and folders, but only at the top level of the
            ' backup.
            For Each entry As String In Directory.GetFileSystemEntries(Path.Combine(box.Location, "part"))
                names.Add(Path.GetFileName(entry))
            Next
            ' An ordinal sort puts uppercase before lowercase, giving E, L, O, then s in the
            ' expected array, whatever the culture.
            names.Sort(StringComparer.Ordinal)
            Assert.Equal({"EmailTemplates.ini", "Language", "OutgoingMethods_conf.dat", "settings.ini"}, names.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub Restore_NewFormatBackup_CopiesItemsAndKeepsThisMachinesFaxFolders()
        Using box As New WizardSandbox()
            FillInstall(box)
            JalriBex.ModuleWizard.params.m_backup.m_location = box.Location
            JalriBex.ModuleWizard.params.m_backup.m_folder = "full"
            JalriBex.ModuleWizard.params.m_backup.m_save_All = True
            ' The backup is taken from the sandbox install first and then restored onto a second
            ' data folder.
            JalriBex.ModuleWizard.Action_Backup()

            ' Another machine: its own fax folders, one with the trailing backslash it trims.
            Dim other As String = Path.Combine(box.Root, "other")
            box.Write("other/settings.ini", "[Options]", "sip-fax-inboxpath=D:\Faxes\In\", "displayname=Other", "[Send]", "SendPath=D:\Faxes\Out")
            ' Only path_AppData moves, so the restore writes into "other" while path_App still
            ' points at Data.
            JalriBex.ModuleAppSettings.path_AppData = other
            JalriBex.ModuleWizard.params.m_restore.m_folder = Path.Combine(box.Location, "full")
            JalriBex.ModuleWizard.params.m_restore.m_restore_Settings = True
            JalriBex.ModuleWizard.params.m_restore.m_restore_SentFaxes = True
            JalriBex.ModuleWizard.params.m_restore.m_restore_ReceivedFaxes = True

            JalriBex.ModuleWizard.Action_Restore()

            Dim ini As String = Path.Combine(other, "settings.ini")
            ' displayname comes from the backup, while the two fax folders below keep the values
            ' in the installed file, with "D:\Faxes\In\" trimmed to "D:\Faxes\In".
            Assert.Equal("Office fax", m_INIfiles.ReadIni("Options", "displayname", "", ini))
            Assert.Equal("D:\Faxes\In", m_INIfiles.ReadIni("Options", "sip-fax-inboxpath", "", ini))
            Assert.Equal("D:\Faxes\Out", m_INIfiles.ReadIni("Send", "SendPath", "", ini))
            ' Keys the installed file lacked get this machine's default folders.
            Assert.Equal(Path.Combine(other, "fax"), m_INIfiles.ReadIni("Options", "capi-fax-inboxpath", "", ini))
            ' The templates file is copied unchanged: it must match the file the backup was taken
            ' from.
            Assert.Equal(File.ReadAllText(Path.Combine(box.Data, "EmailTemplates.ini")), File.ReadAllText(Path.Combine(other, "EmailTemplates.ini")))
            For Each f As String In {"Language/ru-RU/T38Backup.ini", "fax/in.tif", "faxout/sub/out.tif", "audioout/msg.wav"}
                Assert.True(File.Exists(Path.Combine(other, f)), f)
            Next
            ' Action_SetAccess: the data folder opened to everyone, and the three keys made.
            Assert.Equal("777 666", WizardSandbox.Modes(Path.Combine(other, "faxout/sub"), Path.Combine(other, "faxout/sub/out.tif")))
            Assert.True(WizardSandbox.KeyExists("IncomingMethods") And WizardSandbox.KeyExists("OutgoingMethods") And WizardSandbox.KeyExists("Mail2Fax"))
        End Using
    End Sub

    <Fact>
    Public Sub Restore_Backup831_ConvertsSettingsAndTemplatesAndSkipsOldLanguageFiles()
        Using box As New WizardSandbox()
            ' This backup layout holds an old "ptty" key, an old displayname and an old fax
            ' folder, with no fax or faxout entries in [Send].
            box.Write("backups/old/settings.ini", "[Options]", "ptty=1", "displayname=SolmeNex", "sip-fax-inboxpath=C:\Old\Fax")
            box.Write("backups/old/EmailTemplates.ini", "[EmailTempl_BuiltIn_IncomingFax]", "SubjectOK=Old subject")
            box.Write("backups/old/Language/ru-RU/T38setup.ini", "[Form_Main]", "Caption=x")
            ' No backup is taken here, and no settings.ini exists in Data, so the restore has no
            ' installed file to keep fax folders from.
            JalriBex.ModuleWizard.params.m_restore.m_folder = Path.Combine(box.Location, "old")
            JalriBex.ModuleWizard.params.m_restore.m_restore_Settings = True

            JalriBex.ModuleWizard.Action_Restore()

            Dim ini As String = Path.Combine(box.Data, "settings.ini")
            ' The conversion drops ptty and rewrites the old displayname to the current one.
            Assert.False(m_INIfiles.IniKeyExists("Options", "ptty", ini))
            Assert.Equal("SolmeNex Console", m_INIfiles.ReadIni("Options", "displayname", "", ini))
            ' No installed settings.ini: the fax folders are this machine's defaults, not the old ones.
            Assert.Equal(Path.Combine(box.Data, "fax"), m_INIfiles.ReadIni("Options", "sip-fax-inboxpath", "", ini))
            Assert.Equal(Path.Combine(box.Data, "faxout"), m_INIfiles.ReadIni("Send", "SendPath", "", ini))
            Dim tmpl As String = Path.Combine(box.Data, "EmailTemplates.ini")
            ' The value moves from the EmailTempl_BuiltIn_IncomingFax section to
            ' EmailTempl_IncomingFax, and the old section is removed.
            Assert.Equal("Old subject", m_INIfiles.ReadIni("EmailTempl_IncomingFax", "SubjectOK", "", tmpl))
            Assert.False(m_INIfiles.IniSectionExists("EmailTempl_BuiltIn_IncomingFax", tmpl))
            ' The old T38setup.ini language file is skipped, so no Language folder is created at
            ' all.
            Assert.False(Directory.Exists(Path.Combine(box.Data, "Language")))
        End Using
    End Sub

End Class
