''' <summary>
''' The wizard as a user meets it: started through the program's Main under X, clicked through.
''' Each test installs a console in a temporary folder with T38Console.ini beside the program.
''' </summary>
Public Class WizardTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own sandbox. The fields
    ''' below read Root and Data from it in declaration order.
    ''' </summary>
    Private ReadOnly sandbox As New WizardSandbox
    Private ReadOnly root As String = sandbox.Root
    Private ReadOnly install As String = Path.Combine(root, "install")
    Private ReadOnly data As String = sandbox.Data
    ''' <summary>
    ''' This file lies beside the program assembly, outside the sandbox. Every test shares it, which
    ''' is why Dispose deletes it and each test writes or deletes it first.
    ''' </summary>
    Private ReadOnly settingsFile As String = Path.Combine(Path.GetDirectoryName(GetType(JalriBex.ModuleWizard).Assembly.Location), "T38Console.ini")
    Private ReadOnly driver As New WizardDriver

    Public Sub New()
        ' Without administrator rights the tests cannot run, so the constructor stops here with
        ' that message.
        Assert.True(IsAdministrator(), "the wizard runs only with administrator rights: run the tests as root")
        Directory.CreateDirectory(install)
        Directory.CreateDirectory(Path.Combine(data, "fax"))
        Directory.CreateDirectory(Path.Combine(data, "faxout"))
        Directory.CreateDirectory(Path.Combine(data, "Language", "en-GB"))
        ' These files are the installed data that the backup tests copy and that the restore test
        ' checks afterwards.
        File.WriteAllText(Path.Combine(data, "settings.ini"), "[Options]" & vbCrLf & "displayname=Office" & vbCrLf)
        File.WriteAllText(Path.Combine(data, "EmailTemplates.ini"), "[EmailTempl_IncomingFax]" & vbCrLf & "UseDefault=0" & vbCrLf)
        File.WriteAllText(Path.Combine(data, "Language", "en-GB", "T38Backup.ini"), "[Page_Welcome]" & vbCrLf)
        ' The database is written under log, and the restore test later expects it to be
        ' unchanged.
        File.WriteAllText(Path.Combine(data, "log\solmenex.mdb"), "database")
        File.WriteAllText(Path.Combine(data, "fax", "in1.tif"), "received")
        File.WriteAllText(Path.Combine(data, "faxout", "out1.tif"), "sent")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The settings file goes first because it is outside the sandbox and would otherwise be
        ' left for the next test.
        File.Delete(settingsFile)
        sandbox.Dispose()
    End Sub

    ''' <summary>
    ''' Version 9.1.1 is expected to be read as major version 9 and also appears in the default
    ''' backup folder name. An empty Language is allowed.
    ''' </summary>
    Private Sub WriteSettings(Optional ByVal language As String = "")
        File.WriteAllText(settingsFile, "[T38Console]" & vbCrLf & "InstallPath=" & install & vbCrLf & "DataPath=" & data & vbCrLf & "Version=9.1.1" & vbCrLf & "Language=" & language & vbCrLf)
    End Sub

    ''' <summary>
    ''' This reads from the visible page, so it works only inside a driver step while Main is
    ''' running.
    ''' </summary>
    Private Function Text(ByVal id As Integer) As String
        Return WizardDriver.PageControl(id).Text
    End Function

    ''' <summary>
    ''' Every test queues all its steps first and then calls Start. Start runs Main, and the
    ''' driver's timer plays the steps on Main's message loop.
    ''' </summary>
    <Fact>
    Public Sub WithoutInstallationWelcomeLeadsToCannotContinue()
        ' With no settings file next to the program, the console counts as not installed.
        File.Delete(settingsFile)
        driver.WaitFor(JalriBex.ModuleWizard.Page_Welcome_Text_Main)
        driver.Act(Sub() Assert.Equal("SolmeNex T.38 Console Backup or Restore Wizard", WizardDriver.Sheet().Text))
        driver.Click(WizardDriver.ID_NEXT, True)
        driver.WaitFor(JalriBex.ModuleWizard.Page_CannotContinue_Text_ToCloseWizardClickFinish)
        driver.Act(Sub() Assert.Equal("SolmeNex T.38 Console is not installed or not detected on your computer.", Text(JalriBex.ModuleWizard.Page_CannotContinue_Text_Main)))
        ' Back from the cannot-continue page returns to Welcome, and Next leads there again.
        driver.Click(WizardDriver.ID_BACK, True)
        driver.WaitFor(JalriBex.ModuleWizard.Page_Welcome_Text_Main)
        driver.Click(WizardDriver.ID_NEXT, True)
        driver.WaitFor(JalriBex.ModuleWizard.Page_CannotContinue_Text_ToCloseWizardClickFinish)
        driver.Click(WizardDriver.ID_FINISH, True)
        driver.Start(AddressOf JalriBex.ModuleWizard.Main)
        ' Nothing was read, so the install path stays empty.
        Assert.Equal("", JalriBex.ModuleAppSettings.path_App)
    End Sub

    <Fact>
    Public Sub StartReadsSettingsAndShowsTheChosenLanguage()
        WriteSettings("en-GB")
        ' The language file replaces the built-in page texts, and its "\n" is expected to become
        ' CRLF on screen.
        File.WriteAllText(Path.Combine(data, "Language", "en-GB", "T38Backup.ini"), "[Page_Welcome]" & vbCrLf & "Text_ToContinueClickNext=Click Next to carry on." & vbCrLf & "Text_Main=Backs up your\nconsole." & vbCrLf)
        driver.WaitFor(JalriBex.ModuleWizard.Page_Welcome_Text_Main)
        driver.Act(Sub()
                       Assert.Equal("Click Next to carry on.", Text(JalriBex.ModuleWizard.Page_Welcome_Text_Main))
                       Assert.Equal("Backs up your" & vbCrLf & "console.", Text(JalriBex.ModuleWizard.Page_Welcome_HeaderSubTitle))
                   End Sub)
        driver.Click(WizardDriver.ID_NEXT, True)
        driver.WaitFor(JalriBex.ModuleWizard.Page_BackupOrRestore_Option_Backup)
        driver.Click(WizardDriver.ID_CANCEL, True)
        driver.Start(AddressOf JalriBex.ModuleWizard.Main)
        ' InstallPath becomes path_App, and the Version string's leading 9 becomes the major
        ' version.
        Assert.Equal(install, JalriBex.ModuleAppSettings.path_App)
        Assert.Equal(9, JalriBex.ModuleAppSettings.app_VersionMajor)
    End Sub

    <Fact>
    Public Sub SecondStartFindsTheOpenWizardAndEnds()
        File.Delete(settingsFile)
        driver.WaitFor(JalriBex.ModuleWizard.Page_Welcome_Text_Main)
        driver.Act(Sub()
                       ' While the sheet is open, FindMyWindow finds it.
                       Assert.NotEqual(IntPtr.Zero, JalriBex.ModuleFindWindow.FindMyWindow(0))
                       ' A second Main, run inside a step, must return at once and leave a single
                       ' WizardSheet.
                       JalriBex.ModuleWizard.Main()
                       Assert.Equal(1, Application.OpenForms.Cast(Of Form).Count(Function(form) form.GetType().Name = "WizardSheet"))
                   End Sub)
        driver.Click(WizardDriver.ID_CANCEL, True)
        driver.Start(AddressOf JalriBex.ModuleWizard.Main)
        ' Once the wizard has closed, no window is found.
        Assert.Equal(IntPtr.Zero, JalriBex.ModuleFindWindow.FindMyWindow(0))
    End Sub

    <Fact>
    Public Sub StartClosesARunningConsole()
        WriteSettings()
        ' The fake console holds a hidden child whose text is the program's private constant, read
        ' by reflection so the test follows its value.
        Dim console As New Form
        console.Text = "Running console"
        Dim child As New Button
        child.Text = CStr(GetType(JalriBex.ModuleWizard).Assembly.GetType("JalriBex.ModuleFindWindow") _
            .GetField("WINDOWTITLE_CONSOLE_CHILD", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing))
        child.Visible = False
        console.Controls.Add(child)
        console.Show()
        Dim created As IntPtr = child.Handle
        ' DoEvents lets the form finish showing before Main starts looking for it.
        Application.DoEvents()
        driver.WaitFor(JalriBex.ModuleWizard.Page_Welcome_Text_Main)
        ' By the time Welcome shows, Main is expected to have closed the fake console.
        driver.Act(Sub() Assert.True(console.IsDisposed, "the console window is still open"))
        driver.Click(WizardDriver.ID_CANCEL, True)
        driver.Start(AddressOf JalriBex.ModuleWizard.Main)
    End Sub

    <Fact>
    Public Sub BackUpEverything()
        WriteSettings()
        ' Giving the IncomingMethods key a value gives the backup a registry item to save as
        ' IncomingMethods_conf.dat.
        Using key As Microsoft.Win32.RegistryKey = WizardSandbox.Key("IncomingMethods")
            key.SetValue("MaxID", "1")
        End Using
        Dim backups As String = Path.Combine(root, "backups")
        Directory.CreateDirectory(backups)
        ' The progress bar exists only while the wizard runs, so a step captures it for a later
        ' step to check.
        Dim bar As ProgressBar = Nothing

        driver.WaitFor(JalriBex.ModuleWizard.Page_Welcome_Text_Main)
        driver.Click(WizardDriver.ID_NEXT, True)
        driver.WaitFor(JalriBex.ModuleWizard.Page_BackupOrRestore_Option_Backup)
        driver.Click(WizardDriver.ID_NEXT, True)
        driver.WaitFor(JalriBex.ModuleWizard.Page_BackupOptions_Option_All)
        driver.Click(WizardDriver.ID_NEXT, True)
        driver.WaitFor(JalriBex.ModuleWizard.Page_BackupPathAndName_Path_FolderName)
        driver.Act(Sub()
                       Assert.StartsWith("T38Console_Backup_9_1_1_", Text(JalriBex.ModuleWizard.Page_BackupPathAndName_Path_FolderName))
                       ' 1028 is the id of the progress bar on the path page.
                       bar = CType(WizardDriver.PageControl(1028), ProgressBar)
                   End Sub)
        driver.SetText(JalriBex.ModuleWizard.Page_BackupPathAndName_Path_WorkingFolder, backups)
        driver.SetText(JalriBex.ModuleWizard.Page_BackupPathAndName_Path_FolderName, "all")
        driver.Click(WizardDriver.ID_NEXT, True)
        driver.WaitFor(JalriBex.ModuleWizard.Page_BackupCompleted_Contents)
        driver.Act(Sub()
                       ' A full backup is expected to take 11 progress steps and to finish them
                       ' all.
                       Assert.Equal(11, bar.Maximum)
                       Assert.Equal(11, bar.Value)
                       Assert.Equal("all", Text(JalriBex.ModuleWizard.Page_BackupCompleted_Path_Folder))
                       ' The completed contents list one item per line and should show seven
                       ' lines.
                       Assert.Equal(7, Split(Text(JalriBex.ModuleWizard.Page_BackupCompleted_Contents), vbNewLine).Length)
                       ' The show-backup-files box is cleared by sending BM_SETCHECK to its native
                       ' handle, not through a CheckBox property.
                       SendMessage(GetDlgItem(WizardDriver.PageControl(JalriBex.ModuleWizard.Page_BackupCompleted_Option_ShowBackupFiles).Parent.Handle, JalriBex.ModuleWizard.Page_BackupCompleted_Option_ShowBackupFiles), BM_SETCHECK, 0, 0)
                   End Sub)
        driver.Click(WizardDriver.ID_FINISH, True)
        driver.Start(AddressOf JalriBex.ModuleWizard.Main)

        Dim folder As String = Path.Combine(backups, "all")
        ' The database is expected at the top of the backup, not under log, while language and fax
        ' files keep their subfolders.
        For Each name As String In {"settings.ini", "EmailTemplates.ini", "Language/en-GB/T38Backup.ini", "IncomingMethods_conf.dat", "solmenex.mdb", "fax/in1.tif", "faxout/out1.tif"}
            Assert.True(File.Exists(Path.Combine(folder, name)), name & " was not backed up")
        Next
        ' No key, so no licence; a registry key is saved only where it exists.
        Assert.False(File.Exists(Path.Combine(folder, "License.ini")))
        ' Whether the Mail2Fax file exists must match whether its registry key exists on this
        ' machine.
        Assert.Equal(WizardSandbox.KeyExists("Mail2Fax"), File.Exists(Path.Combine(folder, "Mail2Fax_conf.dat")))
    End Sub

    <Fact>
    Public Sub BackupPagesRefuseNoItemAndBadFolders()
        WriteSettings()
        Dim backups As String = Path.Combine(root, "backups")
        ' A folder with a semicolon in its name serves as a refusal case below.
        Directory.CreateDirectory(Path.Combine(backups, "a;b"))
        ' A plain file named afile serves as a folder name that is refused.
        File.WriteAllText(Path.Combine(backups, "afile"), "")
        Dim wizard As JalriBex.ModuleWizard.BackupOptions = Nothing

        driver.WaitFor(JalriBex.ModuleWizard.Page_Welcome_Text_Main)
        driver.Click(WizardDriver.ID_NEXT, True)
        driver.WaitFor(JalriBex.ModuleWizard.Page_BackupOrRestore_Option_Backup)
        driver.Click(WizardDriver.ID_NEXT, True)
        driver.WaitFor(JalriBex.ModuleWizard.Page_BackupOptions_Option_All)
        ' Choosing items switches on the individual boxes, except licence key, which stays off
        ' here.
        driver.Click(JalriBex.ModuleWizard.Page_BackupOptions_Option_Choose)
        driver.Act(Sub()
                       ' No licence key, so its box stays off; the others come on, all ticked.
                       Assert.False(WizardDriver.PageControl(JalriBex.ModuleWizard.Page_BackupOptions_Option_Choose_LicenseKey).Enabled)
                       ' The loop assumes the box ids from Settings to SentAndReceivedFaxes are
                       ' consecutive.
                       For id As Integer = JalriBex.ModuleWizard.Page_BackupOptions_Option_Choose_Settings To JalriBex.ModuleWizard.Page_BackupOptions_Option_Choose_SentAndReceivedFaxes
                           Assert.True(WizardDriver.PageControl(id).Enabled)
                           CType(WizardDriver.PageControl(id), CheckBox).Checked = False
                       Next
                   End Sub)
        driver.Click(WizardDriver.ID_NEXT, True)
        ' The posted Next opens a message box, and this step closes it before the next action
        ' runs.
        driver.ExpectMessage("Select item")
        driver.Act(Sub() CType(WizardDriver.PageControl(JalriBex.ModuleWizard.Page_BackupOptions_Option_Choose_Database), CheckBox).Checked = True)
        driver.Click(WizardDriver.ID_NEXT, True)
        driver.WaitFor(JalriBex.ModuleWizard.Page_BackupPathAndName_Path_FolderName)
        ' Each row is a working folder, a folder name and the caption expected. The cases are
        ' empty, missing and semicolon folders, an empty name, slashes in the name, and a name
        ' already used by a file.
        For Each refusal As String() In {New String() {"", "x", "Enter or select folder"},
                                         New String() {Path.Combine(root, "missing"), "x", "Invalid folder"},
                                         New String() {Path.Combine(backups, "a;b"), "x", "Invalid folder"},
                                         New String() {backups, "", "Enter folder name"},
                                         New String() {backups, "x/y", "Invalid folder name"},
                                         New String() {backups, "x\y", "Invalid folder name"},
                                         New String() {backups, "afile", "Invalid folder"}}
            ' The loop only queues steps, so all rows run later, in order, on the wizard's loop.
            driver.SetText(JalriBex.ModuleWizard.Page_BackupPathAndName_Path_WorkingFolder, refusal(0))
            driver.SetText(JalriBex.ModuleWizard.Page_BackupPathAndName_Path_FolderName, refusal(1))
            driver.Click(WizardDriver.ID_NEXT, True)
            driver.ExpectMessage(refusal(2))
        Next
        ' The last row left the working folder as backups, so only a valid name is needed now.
        driver.SetText(JalriBex.ModuleWizard.Page_BackupPathAndName_Path_FolderName, "db")
        driver.Click(WizardDriver.ID_NEXT, True)
        driver.WaitFor(JalriBex.ModuleWizard.Page_BackupCompleted_Contents)
        ' Only Database was ticked, so it is the only item listed.
        driver.Act(Sub() Assert.Equal("Database", Text(JalriBex.ModuleWizard.Page_BackupCompleted_Contents)))
        driver.Click(WizardDriver.ID_CANCEL, True)
        driver.Start(AddressOf JalriBex.ModuleWizard.Main)

        ' The db folder must hold nothing but the database file.
        Assert.Equal({"solmenex.mdb"}, Directory.GetFileSystemEntries(Path.Combine(backups, "db")).Select(Function(entry) Path.GetFileName(entry)).ToArray())
    End Sub

    <Fact>
    Public Sub RestoreFoundItemsOnly()
        WriteSettings()
        ' The backup holds only settings and a received fax, while the empty folder holds nothing
        ' usable.
        Dim backup As String = Path.Combine(root, "backup")
        Dim empty As String = Path.Combine(root, "empty")
        Directory.CreateDirectory(Path.Combine(backup, "fax"))
        Directory.CreateDirectory(empty)
        File.WriteAllText(Path.Combine(backup, "settings.ini"), "[Options]" & vbCrLf & "displayname=Restored" & vbCrLf)
        File.WriteAllText(Path.Combine(backup, "fax", "old.tif"), "old fax")
        Dim bar As ProgressBar = Nothing

        driver.WaitFor(JalriBex.ModuleWizard.Page_Welcome_Text_Main)
        driver.Click(WizardDriver.ID_NEXT, True)
        driver.WaitFor(JalriBex.ModuleWizard.Page_BackupOrRestore_Option_Restore)
        driver.Click(JalriBex.ModuleWizard.Page_BackupOrRestore_Option_Restore)
        driver.Click(WizardDriver.ID_NEXT, True)
        driver.WaitFor(JalriBex.ModuleWizard.Page_RestorePath_Path_BackupFolder)
        ' An empty backup path is refused first, then a folder with no backup in it.
        driver.Click(WizardDriver.ID_NEXT, True)
        driver.ExpectMessage("Enter or select folder")
        driver.SetText(JalriBex.ModuleWizard.Page_RestorePath_Path_BackupFolder, empty)
        driver.Click(WizardDriver.ID_NEXT, True)
        driver.ExpectMessage("Backup not detected")
        ' Back from the path page and Next again must return to the path page, so the Restore
        ' choice is kept.
        driver.Click(WizardDriver.ID_BACK, True)
        driver.WaitFor(JalriBex.ModuleWizard.Page_BackupOrRestore_Option_Restore)
        driver.Click(WizardDriver.ID_NEXT, True)
        driver.WaitFor(JalriBex.ModuleWizard.Page_RestorePath_Path_BackupFolder)
        ' The trailing slash is expected to be trimmed before the path is stored.
        driver.SetText(JalriBex.ModuleWizard.Page_RestorePath_Path_BackupFolder, backup & "/")
        driver.Click(WizardDriver.ID_NEXT, True)
        driver.WaitFor(JalriBex.ModuleWizard.Page_RestoreOptions_Option_Settings)
        driver.Act(Sub()
                       ' 1078 is the id of the progress bar on the restore options page.
                       bar = CType(WizardDriver.PageControl(1078), ProgressBar)
                       ' Boxes for items this backup lacks must be disabled.
                       For Each id As Integer In {JalriBex.ModuleWizard.Page_RestoreOptions_Option_LicenseKey, JalriBex.ModuleWizard.Page_RestoreOptions_Option_IncomingMethods, JalriBex.ModuleWizard.Page_RestoreOptions_Option_OutgoingMethods, JalriBex.ModuleWizard.Page_RestoreOptions_Option_Mail2FaxRules, JalriBex.ModuleWizard.Page_RestoreOptions_Option_Database, JalriBex.ModuleWizard.Page_RestoreOptions_Option_SentFaxes}
                           Assert.False(WizardDriver.PageControl(id).Enabled, "box " & id & " is on for an item the backup lacks")
                       Next
                       ' Clearing the only two available items makes Next refuse with Select item.
                       CType(WizardDriver.PageControl(JalriBex.ModuleWizard.Page_RestoreOptions_Option_Settings), CheckBox).Checked = False
                       CType(WizardDriver.PageControl(JalriBex.ModuleWizard.Page_RestoreOptions_Option_ReceivedFaxes), CheckBox).Checked = False
                   End Sub)
        driver.Click(WizardDriver.ID_NEXT, True)
        driver.ExpectMessage("Select item")
        driver.Act(Sub()
                       CType(WizardDriver.PageControl(JalriBex.ModuleWizard.Page_RestoreOptions_Option_Settings), CheckBox).Checked = True
                       CType(WizardDriver.PageControl(JalriBex.ModuleWizard.Page_RestoreOptions_Option_ReceivedFaxes), CheckBox).Checked = True
                   End Sub)
        driver.Click(WizardDriver.ID_NEXT, True)
        driver.WaitFor(JalriBex.ModuleWizard.Page_RestoreCompleted_Contents)
        driver.Act(Sub()
                       Assert.Equal("Settings" & vbNewLine & "Received Faxes", Text(JalriBex.ModuleWizard.Page_RestoreCompleted_Contents))
                       ' Settings 3 steps (with no Language folder too), received faxes 1, access 1.
                       Assert.Equal(5, bar.Maximum)
                       Assert.Equal(5, bar.Value)
                       ' The stored folder has no trailing slash.
                       Assert.Equal(backup, JalriBex.ModuleWizard.params.m_restore.m_folder)
                   End Sub)
        driver.Click(WizardDriver.ID_FINISH, True)
        driver.Start(AddressOf JalriBex.ModuleWizard.Main)

        ' The restored settings replaced the installed ones.
        Assert.Equal("Restored", ReadIni("Options", "displayname", "", Path.Combine(data, "settings.ini")))
        Assert.True(File.Exists(Path.Combine(data, "fax", "old.tif")))
        ' The database was not selected, so the installed copy must be untouched.
        Assert.Equal("database", File.ReadAllText(Path.Combine(data, "log\solmenex.mdb")))
    End Sub

End Class
