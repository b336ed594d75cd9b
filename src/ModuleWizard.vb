' Runs a nine-page property-sheet wizard that backs up the program's license, settings files,
' three HKEY_LOCAL_MACHINE keys, database and fax folders into a chosen folder, or restores them
' from one. Main hands over to an instance that is already running, relaunches itself when not
' elevated, loads settings and translated text, then calls CreateMyWizard. Each IntPageNDlgProc
' handles one page; their Next handlers route to the backup pages (2 to 4) or the restore pages (5
' to 7) by dialog ID and fill the shared params structure. The copying runs from a one-shot timer
' in Action_Backup or Action_Restore, which moves a progress bar and then presses a wizard button
' itself.
Imports System.Runtime.InteropServices

Partial Module ModuleWizard

    ''' <summary>
    ''' Each strL_ field starts with English text. ApplyLanguageSettings overwrites it from the
    ''' language file when a language folder is set, and it passes the same English text as the
    ''' ReadIni default. A changed default therefore belongs in both places, or a language file
    ''' lacking the key will show the older wording.
    ''' </summary>
    Dim strL_Caption As String = "SolmeNex T.38 Console Backup or Restore Wizard"

    ''' <summary>
    ''' Page 0 sets this as the big bold title only on pre-Vista systems. On Vista and later only
    ''' its unmanaged copy, ptr_Page_Welcome_HeaderTitle, is made from it in this module.
    ''' </summary>
    Dim strL_Page_Welcome_HeaderTitle As String = "Welcome to the SolmeNex T.38 Console Backup or Restore Wizard"
    ''' <summary>
    ''' Page 0 writes this string into the control named Page_Welcome_HeaderSubTitle and the next
    ''' one into Page_Welcome_Text_Main, so each welcome string lands in the control one step above
    ''' its own name.
    ''' </summary>
    Dim strL_Page_Welcome_Text_Main As String = "This wizard helps you back up or restore SolmeNex T.38 Console settings and files on your computer."
    Dim strL_Page_Welcome_Text_ToContinueClickNext As String = "To continue, click Next."

    ''' <summary>
    ''' None of the page procedures sets the header title or subtitle strings of the
    ''' backup-or-restore, backup options, backup path, restore path and restore options pages on a
    ''' control. Only their ptr_ copies are made from them, at the end of ApplyLanguageSettings.
    ''' </summary>
    Dim strL_Page_BackupOrRestore_HeaderTitle As String = "Backup or Restore SolmeNex T.38 Console"
    Dim strL_Page_BackupOrRestore_HeaderSubTitle As String = "You can back up settings and files, or restore them from a previous backup."
    Dim strL_Page_BackupOrRestore_Text_Main As String = "What do you want to do?"
    ''' <summary>
    ''' An ampersand marks the following letter as the control's keyboard access key. Here Alt+A
    ''' selects the backup option, and Alt+R in the next string selects the restore option.
    ''' Translations should keep one ampersand and avoid letters already used on the same page.
    ''' </summary>
    Dim strL_Page_BackupOrRestore_Option_Backup As String = "B&ack up SolmeNex T.38 Console settings and files"
    Dim strL_Page_BackupOrRestore_Option_Restore As String = "&Restore SolmeNex T.38 Console settings and files"

    Dim strL_Page_BackupOptions_HeaderTitle As String = "What to Back Up"
    Dim strL_Page_BackupOptions_HeaderSubTitle As String = "You can specify SolmeNex T.38 Console items you want to back up"
    Dim strL_Page_BackupOptions_Text_Main As String = "What do you want to back up?"
    ''' <summary>
    ''' This is the label of the radio button that backs up everything. While it is selected, the
    ''' seven choose checkboxes stay disabled, and m_save_All makes Action_Backup run every step
    ''' whatever those boxes hold.
    ''' </summary>
    Dim strL_Page_BackupOptions_Option_All As String = "&All SolmeNex T.38 Console Settings and files created in program operations"
    ''' <summary>
    ''' This static description under the All option has no effect on what Action_Backup copies.
    ''' </summary>
    Dim strL_Page_BackupOptions_Option_All_Text As String = "Includes all settings (SIP, H.323, CAPI 2.0, Fax, E-mail), Incoming and Outgoing Methods (E-mail, Store in a folder, Print), Mail to Fax rules, License Key, sent and received faxes, audio messages and SolmeNex T.38 Console database."
    ''' <summary>
    ''' This is the label of the second radio button. Clicking it enables the seven checkboxes
    ''' below, and the license box is enabled only when a license key can be read.
    ''' </summary>
    Dim strL_Page_BackupOptions_Option_Choose As String = "&Let me choose what to back up"
    Dim strL_Page_BackupOptions_Option_Choose_LicenseKey As String = "License Key"
    Dim strL_Page_BackupOptions_Option_Choose_Settings As String = "Settings (SIP, H.323, CAPI 2.0, Call Routing, Fax, E-mail etc... )"
    Dim strL_Page_BackupOptions_Option_Choose_IncomingMethods As String = "Incoming Methods (Route through e-mail, Store in a folder, Print)"
    Dim strL_Page_BackupOptions_Option_Choose_OutgoingMethods As String = "Outgoing Methods (E-mail Delivery Receipts, Store in a folder, Print)"
    Dim strL_Page_BackupOptions_Option_Choose_Mail2FaxRules As String = "Mail to Fax Customization Rules"
    Dim strL_Page_BackupOptions_Option_Choose_Database As String = "SolmeNex T.38 Console database"
    ''' <summary>
    ''' One checkbox covers three folders: Action_Backup copies fax, faxout and audioout for it and
    ''' counts three progress steps.
    ''' </summary>
    Dim strL_Page_BackupOptions_Option_Choose_SentAndReceivedFaxes As String = "Sent and received faxes, audio messages"

    ''' <summary>
    ''' Page 2 shows this when Next is pressed with the All option off and every checkbox cleared;
    ''' the wizard then stays on that page.
    ''' </summary>
    Dim strL_Page_BackupOptions_Msg_Caption_SelectItem As String = "Select item"
    Dim strL_Page_BackupOptions_Msg_Text_SelectItem As String = "At least one item should be selected."

    Dim strL_Page_BackupPathAndName_HeaderTitle As String = "Backup Type, Destination, and Name"
    Dim strL_Page_BackupPathAndName_HeaderSubTitle As String = "Your settings and files are stored in the destination you specify"
    Dim strL_Page_BackupPathAndName_Text_SelectBackupType As String = "&Select the backup type:"
    ''' <summary>
    ''' This is the only entry added to the backup type combo box. Page 3 also disables the combo
    ''' box, so the type cannot be changed.
    ''' </summary>
    Dim strL_Page_BackupPathAndName_BackupType_Folder As String = "Folder"
    Dim strL_Page_BackupPathAndName_Text_ChoosePlace As String = "Choose a &place to save your backup:"
    Dim strL_Page_BackupPathAndName_ButtonBrowse As String = "Bro&wse..."
    Dim strL_Page_BackupPathAndName_Text_TypeFolderName As String = "T&ype a folder name for this backup:"
    Dim strL_Page_BackupPathAndName_Text_BackupProgress As String = "Backup progress..."
    ''' <summary>
    ''' This prompt is passed to GetBrowseForFolder on pre-Vista systems only; the Vista folder
    ''' dialog used otherwise gets no prompt from this module.
    ''' </summary>
    Dim strL_Page_BackupPathAndName_dlg_SelectFolder As String = "Choose a &place to save your backup:"

    ''' <summary>
    ''' Page 3 checks these in this order: an empty location; a location containing a semicolon or
    ''' not existing (this message is also reused when the backup folder cannot be created); an
    ''' empty folder name; and a folder name containing a backslash or slash.
    ''' </summary>
    Dim strL_Page_BackupPathAndName_Msg_Caption_SelectFolder As String = "Enter or select folder"
    Dim strL_Page_BackupPathAndName_Msg_Text_SelectFolder As String = "The specified folder is empty."
    Dim strL_Page_BackupPathAndName_Msg_Caption_InvalidFolder As String = "Invalid folder"
    Dim strL_Page_BackupPathAndName_Msg_Text_InvalidFolder As String = "The specified folder is invalid or does not exist."
    Dim strL_Page_BackupPathAndName_Msg_Caption_EnterFolderName As String = "Enter folder name"
    Dim strL_Page_BackupPathAndName_Msg_Text_EnterFolderName As String = "The specified folder name is empty."
    Dim strL_Page_BackupPathAndName_Msg_Caption_InvalidFolderName As String = "Invalid folder name"
    Dim strL_Page_BackupPathAndName_Msg_Text_InvalidFolderName As String = "The folder name you entered is not valid."

    ''' <summary>
    ''' This is set as the big bold title of page 4 on pre-Vista systems only.
    ''' </summary>
    Dim strL_Page_BackupCompleted_HeaderTitle As String = "Completing the SolmeNex T.38 Console Backup or Restore Wizard"
    Dim strL_Page_BackupCompleted_Text_Main As String = "SolmeNex T.38 Console backup has been successfully created. The following settings were used:"
    Dim strL_Page_BackupCompleted_Text_Location As String = "Location:"
    Dim strL_Page_BackupCompleted_Text_Folder As String = "Folder:"
    Dim strL_Page_BackupCompleted_Text_Contents As String = "Contents:"
    ''' <summary>
    ''' Page 4 joins these labels, one per line, into its contents box. They appear in the fixed
    ''' order of its checks, for the items m_backup says were saved.
    ''' </summary>
    Dim strL_Page_BackupCompleted_Contents_LicenseKey As String = "License Key"
    Dim strL_Page_BackupCompleted_Contents_Settings As String = "Settings"
    Dim strL_Page_BackupCompleted_Contents_IncomingMethods As String = "Incoming Methods"
    Dim strL_Page_BackupCompleted_Contents_OutgoingMethods As String = "Outgoing Methods"
    Dim strL_Page_BackupCompleted_Contents_Mail2FaxRules As String = "Mail to Fax Rules"
    Dim strL_Page_BackupCompleted_Contents_Database As String = "Database"
    Dim strL_Page_BackupCompleted_Contents_Faxes As String = "Faxes and Audio Messages"
    Dim strL_Page_BackupCompleted_Text_ToSeeBackupFiles As String = "To see your backup files, check the box below:"
    Dim strL_Page_BackupCompleted_Option_ShowBackupFiles As String = "Show backup files"
    Dim strL_Page_BackupCompleted_Text_ToCloseWizardClickFinish As String = "To close this wizard, click Finish."

    ''' <summary>
    ''' The restore path page reuses the same message pairs as the backup path page. It adds the
    ''' not-detected pair, shown when page 5 finds none of the eight kinds of backup data.
    ''' </summary>
    Dim strL_Page_RestorePath_HeaderTitle As String = "Restore"
    Dim strL_Page_RestorePath_HeaderSubTitle As String = "You should specify the folder where your SolmeNex T.38 Console backup is stored"
    Dim strL_Page_RestorePath_Text_SelectBackupFolder As String = "&Select a folder where your SolmeNex T.38 Console settings and data are stored:"
    Dim strL_Page_RestorePath_ButtonBrowse As String = "Bro&wse..."
    Dim strL_Page_RestorePath_dlg_SelectFolder As String = "Choose the folder where backup data is stored:"
    Dim strL_Page_RestorePath_Msg_Caption_SelectFolder As String = "Enter or select folder"
    Dim strL_Page_RestorePath_Msg_Text_SelectFolder As String = "The specified folder is empty."
    Dim strL_Page_RestorePath_Msg_Caption_InvalidFolder As String = "Invalid folder"
    Dim strL_Page_RestorePath_Msg_Text_InvalidFolder As String = "The specified folder is invalid or does not exist."
    Dim strL_Page_RestorePath_Msg_Caption_BackupNotDetected As String = "Backup not detected"
    Dim strL_Page_RestorePath_Msg_Text_BackupNotDetected As String = "SolmeNex T.38 Console backup files not detected in the specified folder."

    Dim strL_Page_RestoreOptions_HeaderTitle As String = "What to Restore"
    Dim strL_Page_RestoreOptions_HeaderSubTitle As String = "You can restore any combination of SolmeNex T.38 Console settings and files."
    Dim strL_Page_RestoreOptions_Text_Main As String = "Select the options you want to use:"
    ''' <summary>
    ''' Each restore option maps to one m_restore_ flag read by page 6. The sent option covers both
    ''' the faxout and audioout folders, and the received option covers the fax folder.
    ''' </summary>
    Dim strL_Page_RestoreOptions_Option_LicenseKey As String = "Restore &License key"
    Dim strL_Page_RestoreOptions_Option_Settings As String = "Restore &Settings (SIP, H.323, CAPI 2.0, Call Routing, Fax, E-mail etc... )"
    Dim strL_Page_RestoreOptions_Option_IncomingMethods As String = "Restore &Incoming Methods (Route through e-mail, Store in a folder, Print)"
    Dim strL_Page_RestoreOptions_Option_OutgoingMethods As String = "Restore &Outgoing Methods (E-mail Delivery Receipts, Store in a folder, Print)"
    Dim strL_Page_RestoreOptions_Option_Mail2FaxRules As String = "Restore &Mail to Fax Customization Rules"
    Dim strL_Page_RestoreOptions_Option_Database As String = "Restore SolmeNex T.38 Console &database"
    Dim strL_Page_RestoreOptions_Option_SentFaxes As String = "Restore sent &faxes and audio messages"
    Dim strL_Page_RestoreOptions_Option_ReceivedFaxes As String = "Restore &received faxes"
    ''' <summary>
    ''' This is the label text for the progress area of page 6; Action_Restore finds the bar itself
    ''' through its window class.
    ''' </summary>
    Dim strL_Page_RestoreOptions_Text_RestoreProgress As String = "Restore progress..."

    Dim strL_Page_RestoreOptions_Msg_Caption_SelectItem As String = "Select item"
    Dim strL_Page_RestoreOptions_Msg_Text_SelectItem As String = "At least one item should be selected."

    Dim strL_Page_RestoreCompleted_HeaderTitle As String = "Completing the SolmeNex T.38 Console Backup or Restore Wizard"
    ''' <summary>
    ''' Page 7 shows this text for every completed restore. Action_Restore does not pass any step
    ''' result to it.
    ''' </summary>
    Dim strL_Page_RestoreCompleted_Text_Main As String = "SolmeNex T.38 Console has been successfully restored. The following settings were used:"
    Dim strL_Page_RestoreCompleted_Text_RestoreFrom As String = "Restore from:"
    Dim strL_Page_RestoreCompleted_Text_Contents As String = "Contents:"
    Dim strL_Page_RestoreCompleted_Contents_LicenseKey As String = "License Key"
    Dim strL_Page_RestoreCompleted_Contents_Settings As String = "Settings"
    Dim strL_Page_RestoreCompleted_Contents_IncomingMethods As String = "Incoming Methods"
    Dim strL_Page_RestoreCompleted_Contents_OutgoingMethods As String = "Outgoing Methods"
    Dim strL_Page_RestoreCompleted_Contents_Mail2FaxRules As String = "Mail to Fax Rules"
    Dim strL_Page_RestoreCompleted_Contents_Database As String = "Database"
    Dim strL_Page_RestoreCompleted_Contents_SentFaxes As String = "Sent Faxes and Audio Messages"
    Dim strL_Page_RestoreCompleted_Contents_ReceivedFaxes As String = "Received Faxes"
    Dim strL_Page_RestoreCompleted_Text_ToCloseWizardClickFinish As String = "To close this wizard, click Finish."

    ''' <summary>
    ''' These are the texts of page 8, which page 0 opens when no install path is known. Page 8
    ''' replaces the Text_Main string with a built version message when path_App is set.
    ''' </summary>
    Dim strL_Page_CannotContinue_HeaderTitle As String = "Cannot Continue the SolmeNex T.38 Console Backup or Restore Wizard"
    Dim strL_Page_CannotContinue_Text_Main As String = "SolmeNex T.38 Console is not installed or not detected on your computer."
    Dim strL_Page_CannotContinue_Text_ToCloseWizardClickFinish As String = "To close this wizard, click Finish."

    ''' <summary>
    ''' This holds the choices collected by pages 2 and 3, which Action_Backup,
    ''' GetNumberOfSteps_Backup and page 4 read.
    ''' </summary>
    Structure BackupOptions
        ''' <summary>
        ''' This is the parent folder picked on page 3. When Next was accepted it had been trimmed,
        ''' contained no semicolon and existed.
        ''' </summary>
        Public m_location As String
        ''' <summary>
        ''' This is the name of the backup subfolder from page 3. It is not trimmed and contains no
        ''' backslash or slash. Combined with m_location, it gives the folder that Action_Backup
        ''' writes to and page 4 opens.
        ''' </summary>
        Public m_folder As String
        ''' <summary>
        ''' This is True when the All radio button was checked. Action_Backup then runs every step
        ''' through its Or tests, and GetNumberOfSteps_Backup returns 11, whatever the individual
        ''' flags hold.
        ''' </summary>
        Public m_save_All As Boolean
        ''' <summary>
        ''' The individual flags are read even while their checkboxes are disabled under All, so
        ''' they can be True together with m_save_All. Every consumer tests m_save_All first or
        ''' combines it with Or.
        ''' </summary>
        Public m_save_License As Boolean
        Public m_save_Settings As Boolean
        Public m_save_IncomingMethods As Boolean
        Public m_save_OutgoingMethods As Boolean
        Public m_save_Mail2FaxRules As Boolean
        Public m_save_Database As Boolean
        ''' <summary>
        ''' This one flag covers the fax, faxout and audioout folders together.
        ''' </summary>
        Public m_save_Faxes As Boolean
    End Structure

    ''' <summary>
    ''' The m_have_ flags come from page 5's look at the backup folder and only decide which page 6
    ''' checkboxes are enabled. The m_restore_ flags are the user's checks, and they drive
    ''' Action_Restore, GetNumberOfSteps_Restore and page 7.
    ''' </summary>
    Structure RestoreOptions
        ''' <summary>
        ''' This is the backup folder as returned by InCorrectDir from page 5's trimmed text; every
        ''' restore source path is combined from it.
        ''' </summary>
        Public m_folder As String
        ''' <summary>
        ''' Page 6 sets these from its checkboxes on Next. A flag for an item that page 5 did not
        ''' detect is False, because page 6 unchecks and disables such boxes when it activates.
        ''' </summary>
        Public m_restore_License As Boolean
        Public m_restore_Settings As Boolean
        Public m_restore_IncomingMethods As Boolean
        Public m_restore_OutgoingMethods As Boolean
        Public m_restore_Mail2FaxRules As Boolean
        Public m_restore_Database As Boolean
        ''' <summary>
        ''' This flag covers the faxout and audioout folders and counts as two progress steps.
        ''' </summary>
        Public m_restore_SentFaxes As Boolean
        Public m_restore_ReceivedFaxes As Boolean

        ''' <summary>
        ''' The license flag needs more than a file. License.ini must exist, its Version must equal
        ''' app_VersionMajor, and its Key and RegInfo must be non-blank and pass My7_Check_Key.
        ''' </summary>
        Public m_have_License As Boolean
        ''' <summary>
        ''' This is True when any of settings.ini, EmailTemplates.ini or the Language folder exists
        ''' in the backup.
        ''' </summary>
        Public m_have_Settings As Boolean
        Public m_have_IncomingMethods As Boolean
        Public m_have_OutgoingMethods As Boolean
        Public m_have_Mail2FaxRules As Boolean
        Public m_have_Database As Boolean
        ''' <summary>
        ''' This is True when either faxout or audioout exists.
        ''' </summary>
        Public m_have_SentFaxes As Boolean
        Public m_have_ReceivedFaxes As Boolean
    End Structure

    ''' <summary>
    ''' This holds both option sets, so the whole wizard state lives in the single params field.
    ''' </summary>
    Structure WizardOptions
        Public m_backup As BackupOptions
        Public m_restore As RestoreOptions
    End Structure

    ''' <summary>
    ''' These are unmanaged UTF-16 copies of the caption and header strings, made by
    ''' Marshal.StringToCoTaskMemUni at the end of ApplyLanguageSettings so that they carry the
    ''' translated text. Native structures need a pointer rather than a managed String. Each copy
    ''' stays valid until Marshal.FreeCoTaskMem is called on it.
    ''' </summary>
    Dim ptr_Caption As IntPtr
    Dim ptr_Page_Welcome_HeaderTitle As IntPtr

    Dim ptr_Page_BackupOrRestore_HeaderTitle As IntPtr
    Dim ptr_Page_BackupOrRestore_HeaderSubTitle As IntPtr

    Dim ptr_Page_BackupOptions_HeaderTitle As IntPtr
    Dim ptr_Page_BackupOptions_HeaderSubTitle As IntPtr

    Dim ptr_Page_BackupPathAndName_HeaderTitle As IntPtr
    Dim ptr_Page_BackupPathAndName_HeaderSubTitle As IntPtr

    Dim ptr_Page_BackupCompleted_HeaderTitle As IntPtr

    Dim ptr_Page_RestorePath_HeaderTitle As IntPtr
    Dim ptr_Page_RestorePath_HeaderSubTitle As IntPtr

    Dim ptr_Page_RestoreOptions_HeaderTitle As IntPtr
    Dim ptr_Page_RestoreOptions_HeaderSubTitle As IntPtr

    Dim ptr_Page_RestoreCompleted_HeaderTitle As IntPtr

    Dim ptr_Page_CannotContinue_HeaderTitle As IntPtr

    ''' <summary>
    ''' WithEvents lets the Handles clauses of TimerBackup_Tick and TimerRestore_Tick attach to
    ''' whatever Timer object is assigned here. Each timer is created when a Next press starts the
    ''' work and disposed after its first tick.
    ''' </summary>
    Dim WithEvents TimerBackup As Windows.Forms.Timer
    Dim WithEvents TimerRestore As Windows.Forms.Timer

    ''' <summary>
    ''' The array has nine slots, indices 0 through 8, one per page procedure below.
    ''' </summary>
    Public ahpsp(8) As IntPtr

    ''' <summary>
    ''' This is the state shared across pages. The page procedures write it on Next, and the action
    ''' and step-count routines read it later, all on the UI thread.
    ''' </summary>
    Public params As WizardOptions

    ''' <summary>
    ''' A delegate handed to native code must stay reachable while it can still be called. Module
    ''' fields keep these nine reachable for the whole run, one per IntPageNDlgProc.
    ''' </summary>
    Public DlgProc0 As m_CommonDialog.DialogProc
    Public DlgProc1 As m_CommonDialog.DialogProc
    Public DlgProc2 As m_CommonDialog.DialogProc
    Public DlgProc3 As m_CommonDialog.DialogProc
    Public DlgProc4 As m_CommonDialog.DialogProc
    Public DlgProc5 As m_CommonDialog.DialogProc
    Public DlgProc6 As m_CommonDialog.DialogProc
    Public DlgProc7 As m_CommonDialog.DialogProc
    Public DlgProc8 As m_CommonDialog.DialogProc

    ''' <summary>
    ''' These are GDI font handles from Font.ToHfont for the big bold header of pages 0, 4, 7 and 8.
    ''' They are created only on pre-Vista systems and deleted in the same page's WM_DESTROY.
    ''' </summary>
    Dim hFontBigBold_Page0 As IntPtr
    Dim hFontBigBold_Page4 As IntPtr
    Dim hFontBigBold_Page7 As IntPtr
    Dim hFontBigBold_Page8 As IntPtr

    ''' <summary>
    ''' These are the Segoe UI handles for each page, created only on Vista and later. Each page's
    ''' WM_DESTROY deletes the handle that its own WM_INITDIALOG branch made, because sys_WinVista
    ''' selects both branches.
    ''' </summary>
    Dim hFont_Page0 As IntPtr
    Dim hFont_Page1 As IntPtr
    Dim hFont_Page2 As IntPtr
    Dim hFont_Page3 As IntPtr
    Dim hFont_Page4 As IntPtr
    Dim hFont_Page5 As IntPtr
    Dim hFont_Page6 As IntPtr
    Dim hFont_Page7 As IntPtr
    Dim hFont_Page8 As IntPtr

    ''' <summary>
    ''' The entry point hands control to an instance that is already running or relaunches itself
    ''' when not elevated. Otherwise it prepares settings and strings before building the wizard.
    ''' </summary>
    Public Sub Main()

        ' FindMyWindow looks for a window of an instance that is already running. When it returns
        ' one, ShowWindow is called on it if IsIconic reports it minimized, SetForegroundWindow
        ' brings it forward, and this process ends without opening a second wizard.
        Dim hWnd As IntPtr = ModuleFindWindow.FindMyWindow(0)
        If hWnd <> IntPtr.Zero Then
            If IsIconic(hWnd) Then ShowWindow(hWnd, 9)
            SetForegroundWindow(hWnd)
            Exit Sub
        End If

        If IsAdministrator() = True Then 'run as administrator

            ' Visual styles are enabled before any window is created, so the wizard's controls
            ' take the themed look.
            Application.EnableVisualStyles()
            LoadIniSettings()

            ' UnloadSolmeNexComponents runs only when an install path is known. Without one the
            ' wizard still opens, and page 0 sends the user to the cannot-continue page.
            If path_App <> "" Then
                UnloadSolmeNexComponents()
            End If

            ' This must run before CreateMyWizard. The pages read the strL_ fields on
            ' WM_INITDIALOG, and the ptr_ header copies are made only at its end.
            ApplyLanguageSettings()

            CreateMyWizard()

        Else 'run restart as administrator

            ExecuteProcessAndExit(Application.ExecutablePath, ProcessWindowStyle.Normal, Nothing, True)

        End If

    End Sub

    ''' <summary>
    ''' The welcome page sets fonts and text on init and sets the wizard buttons on activation. On
    ''' Next it diverts to the cannot-continue page when no install path is known.
    ''' </summary>
    Private Function IntPage0DlgProc(ByVal hwndDlg As IntPtr, ByVal uMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean

        Select Case uMsg

            Case WM_INITDIALOG

                ' Pre-Vista systems get a 12-point bold Verdana header written here. Vista and
                ' later get 9-point Segoe UI on the two body controls and no header text from this
                ' procedure.
                If sys_WinVista = False Then

                    hFontBigBold_Page0 = New Drawing.Font("Verdana", 12, FontStyle.Bold).ToHfont
                    SendMessage(GetDlgItem(hwndDlg, Page_Welcome_HeaderTitle), WM_SETFONT, hFontBigBold_Page0, 0)
                    SendMessage_String(GetDlgItem(hwndDlg, Page_Welcome_HeaderTitle), WM_SETTEXT, 0, strL_Page_Welcome_HeaderTitle)

                Else

                    hFont_Page0 = New Drawing.Font("Segoe UI", 9).ToHfont
                    SendMessage(GetDlgItem(hwndDlg, Page_Welcome_HeaderSubTitle), WM_SETFONT, hFont_Page0, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_Welcome_Text_Main), WM_SETFONT, hFont_Page0, 0)

                End If

                ' These two texts are set on every OS, after the font branch.
                SendMessage_String(GetDlgItem(hwndDlg, Page_Welcome_HeaderSubTitle), WM_SETTEXT, 0, strL_Page_Welcome_Text_Main)
                SendMessage_String(GetDlgItem(hwndDlg, Page_Welcome_Text_Main), WM_SETTEXT, 0, strL_Page_Welcome_Text_ToContinueClickNext)

            Case WM_NOTIFY

                Dim pNMHDR As NMHDR = CType(Marshal.PtrToStructure(lParam, GetType(NMHDR)), NMHDR)

                Select Case pNMHDR.code

                    Case PSN_SETACTIVE

                        ' The button value passed in lParam differs from page to page: 2 here, 3
                        ' on the middle pages, 4 on the two completed pages and 5 on page 8.
                        SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, 2)

                    Case PSN_WIZNEXT
                        '------------------------------------------------

                        If Len(path_App) = 0 Then

                            ' Putting a page ID in DWL_MSGRESULT on PSN_WIZNEXT and returning True
                            ' sends the sheet to that page instead of the next one. There are
                            ' separate Vista and pre-Vista cannot-continue templates, so
                            ' sys_WinVista picks the ID.
                            If sys_WinVista = True Then
                                SetWindowLong(hwndDlg, DWL_MSGRESULT, IDD_CANNOTCONTINUE)
                            Else
                                SetWindowLong(hwndDlg, DWL_MSGRESULT, IDD_CANNOTCONTINUENoVista)
                            End If

                            Return True

                        End If
                        '-------------------------------------------------
                End Select

            ' This deletes the font handle that WM_INITDIALOG made in the same OS branch; the
            ' handle of the other branch was never created.
            Case WM_DESTROY

                If sys_WinVista = False Then
                    DeleteObject(hFontBigBold_Page0)
                Else
                    DeleteObject(hFont_Page0)
                End If

        End Select

        ' Returning False for every other message and notification leaves the default dialog and
        ' sheet handling in place. That includes a plain Next to the following page when an
        ' install path exists.
        Return False

    End Function

    ''' <summary>
    ''' On the backup-or-restore choice page, the Next handler picks the branch by which radio
    ''' button is checked.
    ''' </summary>
    Private Function IntPage1DlgProc(ByVal hwndDlg As IntPtr, ByVal uMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean

        Select Case uMsg

            Case WM_INITDIALOG

                If sys_WinVista = True Then

                    hFont_Page1 = New Drawing.Font("Segoe UI", 9).ToHfont

                    SendMessage(GetDlgItem(hwndDlg, Page_BackupOrRestore_Text_Main), WM_SETFONT, hFont_Page1, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupOrRestore_Option_Backup), WM_SETFONT, hFont_Page1, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupOrRestore_Option_Restore), WM_SETFONT, hFont_Page1, 0)

                End If

                'set default option
                SendMessage(GetDlgItem(hwndDlg, Page_BackupOrRestore_Option_Backup), BM_SETCHECK, 1, 0)

                ' The labels are set after the default check, and they override whatever text the
                ' dialog template carried.
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupOrRestore_Text_Main), WM_SETTEXT, 0, strL_Page_BackupOrRestore_Text_Main)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupOrRestore_Option_Backup), WM_SETTEXT, 0, strL_Page_BackupOrRestore_Option_Backup)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupOrRestore_Option_Restore), WM_SETTEXT, 0, strL_Page_BackupOrRestore_Option_Restore)

            Case WM_DESTROY

                If sys_WinVista = True Then
                    DeleteObject(hFont_Page1)
                End If

            Case WM_NOTIFY

                Dim pNMHDR As NMHDR = CType(Marshal.PtrToStructure(lParam, GetType(NMHDR)), NMHDR)

                Select Case pNMHDR.code

                    Case PSN_SETACTIVE

                        SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, 3)

                    Case PSN_WIZNEXT

                        ' The Backup radio button decides the route. When it is checked, Next goes
                        ' to the backup options page. Anything else goes to the restore path page,
                        ' skipping the backup pages in between.
                        If SendMessage(GetDlgItem(hwndDlg, Page_BackupOrRestore_Option_Backup), BM_GETCHECK, 0, 0) And BST_CHECKED Then
                            SetWindowLong(hwndDlg, DWL_MSGRESULT, IDD_BACKUP_MY)
                        Else
                            SetWindowLong(hwndDlg, DWL_MSGRESULT, IDD_RESTOREPATH)
                        End If

                        Return True

                End Select

        End Select

        Return False

    End Function

    ''' <summary>
    ''' On the backup options page, the All radio disables seven item checkboxes and Choose enables
    ''' them, with the license box enabled only when a key can be read. Next copies every state into
    ''' params.m_backup and refuses an empty selection.
    ''' </summary>
    Private Function IntPage2DlgProc(ByVal hwndDlg As IntPtr, ByVal uMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean

        Dim LicenseKey As String

        Select Case uMsg

            Case WM_INITDIALOG

                If sys_WinVista = True Then

                    hFont_Page2 = New Drawing.Font("Segoe UI", 9).ToHfont

                    SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Text_Main), WM_SETFONT, hFont_Page2, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_All), WM_SETFONT, hFont_Page2, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_All_Text), WM_SETFONT, hFont_Page2, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose), WM_SETFONT, hFont_Page2, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_LicenseKey), WM_SETFONT, hFont_Page2, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Settings), WM_SETFONT, hFont_Page2, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_IncomingMethods), WM_SETFONT, hFont_Page2, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_OutgoingMethods), WM_SETFONT, hFont_Page2, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Mail2FaxRules), WM_SETFONT, hFont_Page2, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Database), WM_SETFONT, hFont_Page2, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_SentAndReceivedFaxes), WM_SETFONT, hFont_Page2, 0)

                End If

                'set default options
                SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_All), BM_SETCHECK, 1, 0)
                ' These are the defaults for Choose mode: every item is checked except the license
                ' key, which stays unchecked until the user checks it.
                SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_LicenseKey), BM_SETCHECK, 0, 0)
                SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Settings), BM_SETCHECK, 1, 0)
                SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_IncomingMethods), BM_SETCHECK, 1, 0)
                SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_OutgoingMethods), BM_SETCHECK, 1, 0)
                SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Mail2FaxRules), BM_SETCHECK, 1, 0)
                SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Database), BM_SETCHECK, 1, 0)
                SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_SentAndReceivedFaxes), BM_SETCHECK, 1, 0)

                ' All is the default mode, so the item boxes start disabled; clicking Choose
                ' enables them.
                EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_LicenseKey), False)
                EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Settings), False)
                EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_IncomingMethods), False)
                EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_OutgoingMethods), False)
                EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Mail2FaxRules), False)
                EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Database), False)
                EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_SentAndReceivedFaxes), False)

                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupOptions_Text_Main), WM_SETTEXT, 0, strL_Page_BackupOptions_Text_Main)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupOptions_Option_All), WM_SETTEXT, 0, strL_Page_BackupOptions_Option_All)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupOptions_Option_All_Text), WM_SETTEXT, 0, strL_Page_BackupOptions_Option_All_Text)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose), WM_SETTEXT, 0, strL_Page_BackupOptions_Option_Choose)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_LicenseKey), WM_SETTEXT, 0, strL_Page_BackupOptions_Option_Choose_LicenseKey)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Settings), WM_SETTEXT, 0, strL_Page_BackupOptions_Option_Choose_Settings)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_IncomingMethods), WM_SETTEXT, 0, strL_Page_BackupOptions_Option_Choose_IncomingMethods)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_OutgoingMethods), WM_SETTEXT, 0, strL_Page_BackupOptions_Option_Choose_OutgoingMethods)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Mail2FaxRules), WM_SETTEXT, 0, strL_Page_BackupOptions_Option_Choose_Mail2FaxRules)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Database), WM_SETTEXT, 0, strL_Page_BackupOptions_Option_Choose_Database)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_SentAndReceivedFaxes), WM_SETTEXT, 0, strL_Page_BackupOptions_Option_Choose_SentAndReceivedFaxes)

            Case WM_DESTROY

                If sys_WinVista = True Then
                    DeleteObject(hFont_Page2)
                End If

            Case WM_COMMAND

                ' In WM_COMMAND, LOWORD of wParam is the control ID and HIWORD is the notification
                ' code.
                Select Case LOWORD(wParam)

                    Case Page_BackupOptions_Option_All

                        Select Case HIWORD(wParam)

                            Case BN_CLICKED

                                ' Disabling only greys the boxes. Their check states stay, and
                                ' Next still reads them into params, where m_save_All then takes
                                ' precedence in every consumer.
                                EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_LicenseKey), False)
                                EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Settings), False)
                                EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_IncomingMethods), False)
                                EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_OutgoingMethods), False)
                                EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Mail2FaxRules), False)
                                EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Database), False)
                                EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_SentAndReceivedFaxes), False)

                        End Select

                    Case Page_BackupOptions_Option_Choose

                        Select Case HIWORD(wParam)

                            Case BN_CLICKED

                                ' The key is read from License.dll in the install folder each time
                                ' Choose is clicked. A blank or whitespace-only result disables
                                ' and unchecks the license box, so no license backup can be
                                ' requested without a key.
                                LicenseKey = ""
                                LicenseKey = My7_Get_RegistrationInformation_Key(IO.Path.Combine(path_App, "License.dll"), 0)
                                If Len(Trim(LicenseKey)) > 0 Then
                                    EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_LicenseKey), True)
                                Else
                                    EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_LicenseKey), False)
                                    SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_LicenseKey), BM_SETCHECK, 0, 0)
                                End If

                                ' The remaining six boxes are enabled without any check, and they
                                ' keep whatever check state they had.
                                EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Settings), True)
                                EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_IncomingMethods), True)
                                EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_OutgoingMethods), True)
                                EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Mail2FaxRules), True)
                                EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Database), True)
                                EnableWindow(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_SentAndReceivedFaxes), True)

                        End Select

                End Select

            Case WM_NOTIFY

                Dim pNMHDR As NMHDR = CType(Marshal.PtrToStructure(lParam, GetType(NMHDR)), NMHDR)

                Select Case pNMHDR.code

                    Case PSN_SETACTIVE

                        SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, 3)

                    Case PSN_WIZNEXT

                        ' BM_GETCHECK And BST_CHECKED is nonzero only for a checked box, and the
                        ' Boolean conversion turns it into True. All eight states are stored
                        ' before the empty test, so a refused Next still leaves params updated.
                        params.m_backup.m_save_All = SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_All), BM_GETCHECK, 0, 0) And BST_CHECKED
                        params.m_backup.m_save_License = SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_LicenseKey), BM_GETCHECK, 0, 0) And BST_CHECKED
                        params.m_backup.m_save_Settings = SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Settings), BM_GETCHECK, 0, 0) And BST_CHECKED
                        params.m_backup.m_save_IncomingMethods = SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_IncomingMethods), BM_GETCHECK, 0, 0) And BST_CHECKED
                        params.m_backup.m_save_OutgoingMethods = SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_OutgoingMethods), BM_GETCHECK, 0, 0) And BST_CHECKED
                        params.m_backup.m_save_Mail2FaxRules = SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Mail2FaxRules), BM_GETCHECK, 0, 0) And BST_CHECKED
                        params.m_backup.m_save_Database = SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_Database), BM_GETCHECK, 0, 0) And BST_CHECKED
                        params.m_backup.m_save_Faxes = SendMessage(GetDlgItem(hwndDlg, Page_BackupOptions_Option_Choose_SentAndReceivedFaxes), BM_GETCHECK, 0, 0) And BST_CHECKED

                        ' Only a Choose selection with every box cleared fails here. With All
                        ' checked, m_save_All is True and Next always passes.
                        If params.m_backup.m_save_All = False And params.m_backup.m_save_License = False And params.m_backup.m_save_Settings = False And params.m_backup.m_save_IncomingMethods = False And params.m_backup.m_save_OutgoingMethods = False And params.m_backup.m_save_Mail2FaxRules = False And params.m_backup.m_save_Database = False And params.m_backup.m_save_Faxes = False Then

                            MsgBox(strL_Page_BackupOptions_Msg_Text_SelectItem, MsgBoxStyle.Exclamation, strL_Page_BackupOptions_Msg_Caption_SelectItem)
                            ' Setting DWL_MSGRESULT to -1 and returning True keeps the wizard on
                            ' this page after the message box.
                            SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                            Return True

                        End If

                End Select

        End Select

        Return False

    End Function

    ''' <summary>
    ''' The backup destination page validates the parent folder and the name, creates the backup
    ''' folder, then locks the page and starts TimerBackup. The disabled Browse button marks that
    ''' the backup phase has begun.
    ''' </summary>
    Private Function IntPage3DlgProc(ByVal hwndDlg As IntPtr, ByVal uMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean

        Dim txt As String = ""
        Dim i As Integer

        Select Case uMsg

            Case WM_INITDIALOG

                If sys_WinVista = True Then

                    hFont_Page3 = New Drawing.Font("Segoe UI", 9).ToHfont

                    SendMessage(GetDlgItem(hwndDlg, Page_BackupPathAndName_Text_SelectBackupType), WM_SETFONT, hFont_Page3, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupPathAndName_BackupType_Folder), WM_SETFONT, hFont_Page3, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupPathAndName_Text_ChoosePlace), WM_SETFONT, hFont_Page3, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupPathAndName_Path_WorkingFolder), WM_SETFONT, hFont_Page3, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupPathAndName_ButtonBrowse), WM_SETFONT, hFont_Page3, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupPathAndName_Text_TypeFolderName), WM_SETFONT, hFont_Page3, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupPathAndName_Path_FolderName), WM_SETFONT, hFont_Page3, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupPathAndName_Text_BackupProgress), WM_SETFONT, hFont_Page3, 0)
                    SendMessage(GetDlgItem(hwndDlg, 1028), WM_SETFONT, hFont_Page3, 0)

                End If

                'set default options

                EnableWindow(GetDlgItem(hwndDlg, Page_BackupPathAndName_Text_SelectBackupType), False)
                ' The backup type combo box holds one entry, and it stays disabled along with its
                ' label.
                EnableWindow(GetDlgItem(hwndDlg, Page_BackupPathAndName_BackupType_Folder), False)

                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupPathAndName_BackupType_Folder), CB_ADDSTRING, 0, strL_Page_BackupPathAndName_BackupType_Folder)
                ' CB_SELECTSTRING with -1 searches the whole list from the start, so it selects
                ' the single entry just added.
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupPathAndName_BackupType_Folder), CB_SELECTSTRING, -1, strL_Page_BackupPathAndName_BackupType_Folder)
                ' The desktop is the default parent folder.
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupPathAndName_Path_WorkingFolder), WM_SETTEXT, 0, Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
                ' The default backup name is a fixed prefix, then app_Version with every dot
                ' replaced by an underscore (9.1.1 becomes 9_1_1), then the local time as
                ' MM-dd-yy_HH-mm. Two backups started in the same minute therefore get the same
                ' default name.
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupPathAndName_Path_FolderName), WM_SETTEXT, 0, "T38Console_Backup_" & Replace(app_Version, ".", "_", , -1, CompareMethod.Binary) & "_" & Format(Now, "MM-dd-yy_HH-mm"))

                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupPathAndName_Text_SelectBackupType), WM_SETTEXT, 0, strL_Page_BackupPathAndName_Text_SelectBackupType)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupPathAndName_Text_ChoosePlace), WM_SETTEXT, 0, strL_Page_BackupPathAndName_Text_ChoosePlace)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupPathAndName_ButtonBrowse), WM_SETTEXT, 0, strL_Page_BackupPathAndName_ButtonBrowse)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupPathAndName_Text_TypeFolderName), WM_SETTEXT, 0, strL_Page_BackupPathAndName_Text_TypeFolderName)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupPathAndName_Text_BackupProgress), WM_SETTEXT, 0, strL_Page_BackupPathAndName_Text_BackupProgress)

            Case WM_DESTROY

                If sys_WinVista = True Then
                    DeleteObject(hFont_Page3)
                End If

            Case WM_NOTIFY

                Dim pNMHDR As NMHDR = CType(Marshal.PtrToStructure(lParam, GetType(NMHDR)), NMHDR)

                Select Case pNMHDR.code

                    ' The first Next press runs the whole check-and-start sequence. Once Browse
                    ' has been disabled below, a later PSN_WIZNEXT skips this block and returns
                    ' False, so the default navigation proceeds.
                    Case PSN_WIZNEXT
                        '------------------------------------------------

                        If IsWindowEnabled(GetDlgItem(hwndDlg, Page_BackupPathAndName_ButtonBrowse)) = True Then 'back up phase

                            'get choosen folder path

                            i = SendMessage(GetDlgItem(hwndDlg, Page_BackupPathAndName_Path_WorkingFolder), WM_GETTEXTLENGTH, 0, 0)

                            ' WM_GETTEXTLENGTH gives the length without the terminator. For a
                            ' 12-character path, the buffer holds 13 null characters, WM_GETTEXT
                            ' is given 13 so the terminator fits, and Left(txt, 12) keeps only the
                            ' text.
                            If i > 0 Then

                                txt = StrDup(i + 1, vbNullChar)
                                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupPathAndName_Path_WorkingFolder), WM_GETTEXT, i + 1, txt)
                                ' Trim drops leading and trailing spaces, so a path made only of
                                ' spaces counts as empty below.
                                txt = Trim(Left(txt, i))

                            End If

                            If Len(txt) = 0 Then

                                MsgBox(strL_Page_BackupPathAndName_Msg_Text_SelectFolder, MsgBoxStyle.Exclamation, strL_Page_BackupPathAndName_Msg_Caption_SelectFolder)
                                SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                                Return True

                            ElseIf InStr(txt, ";") > 0 Or Not IO.Directory.Exists(txt) Then

                                ' A semicolon is refused in the same test as a missing folder.
                                ' Because the Or is not short-circuiting, Directory.Exists is
                                ' still evaluated either way.
                                MsgBox(strL_Page_BackupPathAndName_Msg_Text_InvalidFolder, MsgBoxStyle.Exclamation, strL_Page_BackupPathAndName_Msg_Caption_InvalidFolder)
                                SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                                Return True

                            Else
                                ' The location is stored only after both checks pass, so
                                ' m_location keeps its earlier value when Next is refused.
                                params.m_backup.m_location = txt
                            End If

                            'get backup folder name

                            txt = ""
                            ' The buffer is reset first, so an empty name field cannot reuse the
                            ' location text read above.
                            i = SendMessage(GetDlgItem(hwndDlg, Page_BackupPathAndName_Path_FolderName), WM_GETTEXTLENGTH, 0, 0)

                            If i > 0 Then

                                txt = StrDup(i + 1, vbNullChar)
                                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupPathAndName_Path_FolderName), WM_GETTEXT, i + 1, txt)
                                ' Unlike the location, the folder name is not trimmed, so leading
                                ' or trailing spaces stay in the name.
                                txt = Left(txt, i)

                            End If

                            If Len(txt) = 0 Then

                                MsgBox(strL_Page_BackupPathAndName_Msg_Text_EnterFolderName, MsgBoxStyle.Exclamation, strL_Page_BackupPathAndName_Msg_Caption_EnterFolderName)
                                SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                                Return True

                            ElseIf InStr(txt, "\") > 0 Or InStr(txt, "/") > 0 Then

                                ' Only a backslash or slash is refused here. Other characters that
                                ' make Path.Combine or CreateDirectory throw are caught below and
                                ' reported with the invalid-folder message.
                                MsgBox(strL_Page_BackupPathAndName_Msg_Text_InvalidFolderName, MsgBoxStyle.Exclamation, strL_Page_BackupPathAndName_Msg_Caption_InvalidFolderName)
                                SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                                Return True

                            Else
                                ' m_folder is set before the folder is created, so a failed
                                ' creation still leaves the new name in params.
                                params.m_backup.m_folder = txt
                            End If

                            ' The backup folder is made here, so a place where it cannot be made
                            ' is refused before the copy starts instead of ending in a backup
                            ' reported as made with nothing in it.
                            Try
                                IO.Directory.CreateDirectory(IO.Path.Combine(params.m_backup.m_location, params.m_backup.m_folder))
                            Catch
                                MsgBox(strL_Page_BackupPathAndName_Msg_Text_InvalidFolder, MsgBoxStyle.Exclamation, strL_Page_BackupPathAndName_Msg_Caption_InvalidFolder)
                                SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                                Return True
                            End Try

                            ' Disabling the inputs locks the page during the backup. The Next
                            ' handler above tests the disabled Browse button to tell the second
                            ' Next from the first.
                            EnableWindow(GetDlgItem(hwndDlg, Page_BackupPathAndName_Text_ChoosePlace), False)
                            EnableWindow(GetDlgItem(hwndDlg, Page_BackupPathAndName_Path_WorkingFolder), False)
                            EnableWindow(GetDlgItem(hwndDlg, Page_BackupPathAndName_ButtonBrowse), False)
                            EnableWindow(GetDlgItem(hwndDlg, Page_BackupPathAndName_Text_TypeFolderName), False)
                            EnableWindow(GetDlgItem(hwndDlg, Page_BackupPathAndName_Path_FolderName), False)

                            ' The wizard buttons are set from a zero value before the work starts.
                            ' The sheet is then changed again, through PSM_ENABLEWIZBUTTONS on
                            ' Vista or by disabling its control 2 otherwise. Action_Backup
                            ' reverses both when it finishes.
                            SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, 0)

                            If sys_WinVista = True Then
                                SendMessage(GetParent(hwndDlg), PSM_ENABLEWIZBUTTONS, 0, 16)
                            Else
                                EnableWindow(GetDlgItem(GetParent(hwndDlg), 2), False)
                            End If

                            ' The page stays where it is. Moving on happens later, when
                            ' Action_Backup presses the wizard button.
                            SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)

                            ' This is a new Windows Forms timer with the default 100 ms interval.
                            ' Its tick runs on this UI thread after this notification has
                            ' returned, and Tag carries the page handle to Action_Backup.
                            TimerBackup = New Windows.Forms.Timer
                            TimerBackup.Tag = hwndDlg
                            TimerBackup.Enabled = True

                            Return True

                        End If
                        '-------------------------------------------------

                    Case PSN_SETACTIVE

                        SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, 3)

                End Select

            Case WM_COMMAND

                Select Case LOWORD(wParam)

                    Case Page_BackupPathAndName_ButtonBrowse

                        Select Case HIWORD(wParam)

                            Case BN_CLICKED

                                ' On Vista and later, the dialog starts from the current text only
                                ' when that text names an existing folder. GetBrowseForFolder gets
                                ' the text as it is.
                                i = SendMessage(GetDlgItem(hwndDlg, Page_BackupPathAndName_Path_WorkingFolder), WM_GETTEXTLENGTH, 0, 0)

                                If i > 0 Then

                                    txt = StrDup(i + 1, vbNullChar)
                                    SendMessage_String(GetDlgItem(hwndDlg, Page_BackupPathAndName_Path_WorkingFolder), WM_GETTEXT, i + 1, txt)
                                    txt = Trim(Left(txt, i))

                                End If

                                If sys_WinVista = True Then
                                    Using fsd As New ISelectFolderDialog
                                        If Len(txt) > 0 Then
                                            If IO.Directory.Exists(txt) Then fsd.InitialFolder = txt
                                        End If
                                        ' The chosen folder replaces the text only on OK;
                                        ' cancelling leaves the text unchanged.
                                        If fsd.ShowDialog(GetParent(hwndDlg)) = DialogResult.OK Then
                                            SendMessage_String(GetDlgItem(hwndDlg, Page_BackupPathAndName_Path_WorkingFolder), WM_SETTEXT, 0, fsd.Folder)
                                        End If
                                    End Using
                                Else
                                    txt = GetBrowseForFolder(GetParent(hwndDlg), txt, strL_Page_BackupPathAndName_dlg_SelectFolder)
                                    ' An empty result from GetBrowseForFolder leaves the text
                                    ' unchanged.
                                    If txt <> "" Then SendMessage_String(GetDlgItem(hwndDlg, Page_BackupPathAndName_Path_WorkingFolder), WM_SETTEXT, 0, txt)
                                End If

                        End Select

                End Select

        End Select

        Return False

    End Function

    ''' <summary>
    ''' The backup completed page shows the location, folder name and saved items from
    ''' params.m_backup each time it activates. On Finish it can open the backup folder.
    ''' </summary>
    Private Function IntPage4DlgProc(ByVal hwndDlg As IntPtr, ByVal uMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean

        Dim txt As String
        Dim max_path_len As Integer
        Dim short_path As String

        Select Case uMsg

            Case WM_INITDIALOG

                ' As on page 0, pre-Vista systems get the bold Verdana title, and Vista and later
                ' get Segoe UI on the body controls only.
                If sys_WinVista = False Then

                    hFontBigBold_Page4 = New Drawing.Font("Verdana", 12, FontStyle.Bold).ToHfont

                    SendMessage(GetDlgItem(hwndDlg, Page_BackupCompleted_HeaderTitle), WM_SETFONT, hFontBigBold_Page4, 0)

                    SendMessage_String(GetDlgItem(hwndDlg, Page_BackupCompleted_HeaderTitle), WM_SETTEXT, 0, strL_Page_BackupCompleted_HeaderTitle)

                Else

                    hFont_Page4 = New Drawing.Font("Segoe UI", 9).ToHfont

                    SendMessage(GetDlgItem(hwndDlg, Page_BackupCompleted_Text_Main), WM_SETFONT, hFont_Page4, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupCompleted_Text_Location), WM_SETFONT, hFont_Page4, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupCompleted_Path_Location), WM_SETFONT, hFont_Page4, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupCompleted_Text_Folder), WM_SETFONT, hFont_Page4, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupCompleted_Path_Folder), WM_SETFONT, hFont_Page4, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupCompleted_Text_Contents), WM_SETFONT, hFont_Page4, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupCompleted_Contents), WM_SETFONT, hFont_Page4, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupCompleted_Text_ToSeeBackupFiles), WM_SETFONT, hFont_Page4, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupCompleted_Option_ShowBackupFiles), WM_SETFONT, hFont_Page4, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_BackupCompleted_Text_ToCloseWizardClickFinish), WM_SETFONT, hFont_Page4, 0)

                End If

                'set default options
                SendMessage(GetDlgItem(hwndDlg, Page_BackupCompleted_Option_ShowBackupFiles), BM_SETCHECK, 1, 0)

                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupCompleted_Text_Main), WM_SETTEXT, 0, strL_Page_BackupCompleted_Text_Main)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupCompleted_Text_Location), WM_SETTEXT, 0, strL_Page_BackupCompleted_Text_Location)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupCompleted_Text_Folder), WM_SETTEXT, 0, strL_Page_BackupCompleted_Text_Folder)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupCompleted_Text_Contents), WM_SETTEXT, 0, strL_Page_BackupCompleted_Text_Contents)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupCompleted_Text_ToSeeBackupFiles), WM_SETTEXT, 0, strL_Page_BackupCompleted_Text_ToSeeBackupFiles)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupCompleted_Option_ShowBackupFiles), WM_SETTEXT, 0, strL_Page_BackupCompleted_Option_ShowBackupFiles)
                SendMessage_String(GetDlgItem(hwndDlg, Page_BackupCompleted_Text_ToCloseWizardClickFinish), WM_SETTEXT, 0, strL_Page_BackupCompleted_Text_ToCloseWizardClickFinish)

            Case WM_DESTROY

                If sys_WinVista = False Then
                    DeleteObject(hFontBigBold_Page4)
                Else
                    DeleteObject(hFont_Page4)
                End If

            Case WM_NOTIFY

                Dim pNMHDR As NMHDR = CType(Marshal.PtrToStructure(lParam, GetType(NMHDR)), NMHDR)

                Select Case pNMHDR.code

                    Case PSN_SETACTIVE

                        ' The summary is filled on activation from params, which at that point
                        ' holds the values of the backup just run.
                        SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, 4)

                        ' Paths longer than max_path_len characters are shown as their first
                        ' three characters, "... " and their last max_path_len - 4 characters.
                        ' With the pre-Vista limit of 35, a 50-character path becomes 3 + 4 + 31
                        ' = 38 characters, three more than the limit.
                        max_path_len = If(sys_WinVista = True, 55, 35)

                        If Len(params.m_backup.m_location) > max_path_len Then
                            ' For example, with the Vista limit of 55, a 60-character location
                            ' shows as its first 3 characters, "... " and its last 51 characters,
                            ' 58 characters in all.
                            short_path = Left(params.m_backup.m_location, 3) & "... " & Right(params.m_backup.m_location, max_path_len - 4)
                            SendMessage_String(GetDlgItem(hwndDlg, Page_BackupCompleted_Path_Location), WM_SETTEXT, 0, short_path)
                        Else
                            SendMessage_String(GetDlgItem(hwndDlg, Page_BackupCompleted_Path_Location), WM_SETTEXT, 0, params.m_backup.m_location)
                        End If
                        ' The folder name is shown in full, without shortening.
                        SendMessage_String(GetDlgItem(hwndDlg, Page_BackupCompleted_Path_Folder), WM_SETTEXT, 0, params.m_backup.m_folder)

                        txt = ""

                        ' With All, the seven labels are listed without looking at the individual
                        ' flags.
                        If params.m_backup.m_save_All = True Then

                            txt = strL_Page_BackupCompleted_Contents_LicenseKey & vbNewLine & strL_Page_BackupCompleted_Contents_Settings & vbNewLine & strL_Page_BackupCompleted_Contents_IncomingMethods & vbNewLine & strL_Page_BackupCompleted_Contents_OutgoingMethods & vbNewLine & strL_Page_BackupCompleted_Contents_Mail2FaxRules & vbNewLine & strL_Page_BackupCompleted_Contents_Database & vbNewLine & strL_Page_BackupCompleted_Contents_Faxes

                        Else

                            ' Otherwise each set flag adds its label through AddUsingDelimiter
                            ' with vbNewLine. The order is license, settings, incoming, outgoing,
                            ' rules, database, faxes.
                            If params.m_backup.m_save_License = True Then
                                txt = AddUsingDelimiter(strL_Page_BackupCompleted_Contents_LicenseKey, txt, vbNewLine)
                            End If

                            If params.m_backup.m_save_Settings = True Then
                                txt = AddUsingDelimiter(strL_Page_BackupCompleted_Contents_Settings, txt, vbNewLine)
                            End If

                            If params.m_backup.m_save_IncomingMethods = True Then
                                txt = AddUsingDelimiter(strL_Page_BackupCompleted_Contents_IncomingMethods, txt, vbNewLine)
                            End If

                            If params.m_backup.m_save_OutgoingMethods = True Then
                                txt = AddUsingDelimiter(strL_Page_BackupCompleted_Contents_OutgoingMethods, txt, vbNewLine)
                            End If

                            If params.m_backup.m_save_Mail2FaxRules = True Then
                                txt = AddUsingDelimiter(strL_Page_BackupCompleted_Contents_Mail2FaxRules, txt, vbNewLine)
                            End If

                            If params.m_backup.m_save_Database = True Then
                                txt = AddUsingDelimiter(strL_Page_BackupCompleted_Contents_Database, txt, vbNewLine)
                            End If

                            If params.m_backup.m_save_Faxes = True Then
                                txt = AddUsingDelimiter(strL_Page_BackupCompleted_Contents_Faxes, txt, vbNewLine)
                            End If

                        End If

                        SendMessage_String(GetDlgItem(hwndDlg, Page_BackupCompleted_Contents), WM_SETTEXT, 0, txt)
                        '------------------------------------------------

                    Case PSN_WIZFINISH

                        ' Finish opens the combined backup path through ShellExplorerFolder only
                        ' while the box is checked. Returning False lets the sheet close as usual.
                        If SendMessage(GetDlgItem(hwndDlg, Page_BackupCompleted_Option_ShowBackupFiles), BM_GETCHECK, 0, 0) And BST_CHECKED Then

                            ShellExplorerFolder(IO.Path.Combine(params.m_backup.m_location, params.m_backup.m_folder))

                        End If

                End Select

        End Select

        Return False

    End Function

    ''' <summary>
    ''' The restore path page validates the folder, records which backup items it holds in the
    ''' m_have_ flags, and refuses a folder holding none. Back returns explicitly to the
    ''' backup-or-restore page.
    ''' </summary>
    Private Function IntPage5DlgProc(ByVal hwndDlg As IntPtr, ByVal uMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean

        Dim txt As String = ""
        Dim i As Integer

        Select Case uMsg

            Case WM_INITDIALOG

                If sys_WinVista = True Then

                    hFont_Page5 = New Drawing.Font("Segoe UI", 9).ToHfont

                    SendMessage(GetDlgItem(hwndDlg, Page_RestorePath_Text_SelectBackupFolder), WM_SETFONT, hFont_Page5, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_RestorePath_Path_BackupFolder), WM_SETFONT, hFont_Page5, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_RestorePath_ButtonBrowse), WM_SETFONT, hFont_Page5, 0)

                End If

                SendMessage_String(GetDlgItem(hwndDlg, Page_RestorePath_Text_SelectBackupFolder), WM_SETTEXT, 0, strL_Page_RestorePath_Text_SelectBackupFolder)
                SendMessage_String(GetDlgItem(hwndDlg, Page_RestorePath_ButtonBrowse), WM_SETTEXT, 0, strL_Page_RestorePath_ButtonBrowse)

            Case WM_DESTROY

                If sys_WinVista = True Then
                    DeleteObject(hFont_Page5)
                End If

            Case WM_NOTIFY

                Dim pNMHDR As NMHDR = CType(Marshal.PtrToStructure(lParam, GetType(NMHDR)), NMHDR)

                Select Case pNMHDR.code

                    Case PSN_SETACTIVE

                        SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, 3)

                    Case PSN_WIZNEXT
                        '------------------------------------------------

                        Dim LicenseKey As String
                        Dim LicenseKey_Solution As String
                        Dim version As Integer
                        'get folder path

                        i = SendMessage(GetDlgItem(hwndDlg, Page_RestorePath_Path_BackupFolder), WM_GETTEXTLENGTH, 0, 0)
                        ' This uses the same read pattern as page 3: the length, a buffer one
                        ' longer for the terminator, then Left and Trim.
                        If i > 0 Then
                            txt = StrDup(i + 1, vbNullChar)
                            SendMessage_String(GetDlgItem(hwndDlg, Page_RestorePath_Path_BackupFolder), WM_GETTEXT, i + 1, txt)
                            txt = Trim(Left(txt, i))
                        End If

                        ' An empty folder, a folder containing a semicolon, and a missing folder
                        ' are each refused with DWL_MSGRESULT -1, and the wizard stays on this
                        ' page.
                        If Len(txt) = 0 Then
                            MsgBox(strL_Page_RestorePath_Msg_Text_SelectFolder, MsgBoxStyle.Exclamation, strL_Page_RestorePath_Msg_Caption_SelectFolder)
                            SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                            Return True
                        ElseIf InStr(txt, ";") > 0 Or Not IO.Directory.Exists(txt) Then
                            MsgBox(strL_Page_RestorePath_Msg_Text_InvalidFolder, MsgBoxStyle.Exclamation, strL_Page_RestorePath_Msg_Caption_InvalidFolder)
                            SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                            Return True
                        Else
                            ' InCorrectDir's result, not the typed text, becomes the base of every
                            ' detection and restore path.
                            params.m_restore.m_folder = InCorrectDir(txt)

                            ' A License.ini whose version differs from app_VersionMajor counts as
                            ' no license, so a license from another major version is never offered
                            ' for restore.
                            If IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "License.ini")) Then

                                ' GetPrivateProfileInt returns the default 0 when the Version key
                                ' is missing. That fails the comparison unless app_VersionMajor is
                                ' 0.
                                version = GetPrivateProfileInt("License", "Version", 0, IO.Path.Combine(params.m_restore.m_folder, "License.ini"))

                                If version <> app_VersionMajor Then
                                    params.m_restore.m_have_License = False
                                Else

                                    LicenseKey_Solution = ReadIni("License", "Key", "", IO.Path.Combine(params.m_restore.m_folder, "License.ini"))
                                    LicenseKey = ReadIni("License", "RegInfo", "", IO.Path.Combine(params.m_restore.m_folder, "License.ini"))

                                    ' Key and RegInfo must both be non-blank before My7_Check_Key
                                    ' is called; if either is blank, the license is not detected.
                                    If Len(Trim(LicenseKey_Solution)) > 0 Then
                                        If Len(Trim(LicenseKey)) > 0 Then
                                            params.m_restore.m_have_License = My7_Check_Key(IO.Path.Combine(path_App, "License.dll"), LicenseKey_Solution, LicenseKey)
                                        Else
                                            params.m_restore.m_have_License = False
                                        End If
                                    Else
                                        params.m_restore.m_have_License = False
                                    End If

                                End If

                            Else
                                params.m_restore.m_have_License = False
                            End If

                            ' Settings count as present if any one of settings.ini,
                            ' EmailTemplates.ini or the Language folder exists. Action_Restore
                            ' later handles each of the three separately.
                            params.m_restore.m_have_Settings = (IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "settings.ini")) Or IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "EmailTemplates.ini")) Or IO.Directory.Exists(IO.Path.Combine(params.m_restore.m_folder, "Language")))
                            params.m_restore.m_have_IncomingMethods = IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "IncomingMethods_conf.dat"))
                            params.m_restore.m_have_OutgoingMethods = IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "OutgoingMethods_conf.dat"))
                            params.m_restore.m_have_Mail2FaxRules = IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "Mail2Fax_conf.dat"))
                            ' The database is looked for at the top of the backup folder, where
                            ' Action_Backup stores it.
                            params.m_restore.m_have_Database = IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "solmenex.mdb"))
                            params.m_restore.m_have_SentFaxes = (IO.Directory.Exists(IO.Path.Combine(params.m_restore.m_folder, "faxout")) Or IO.Directory.Exists(IO.Path.Combine(params.m_restore.m_folder, "audioout")))
                            params.m_restore.m_have_ReceivedFaxes = IO.Directory.Exists(IO.Path.Combine(params.m_restore.m_folder, "fax"))

                            ' All eight flags being False means nothing usable was found. The
                            ' flags are still stored, but the wizard stays here, so page 6 never
                            ' sees that state.
                            If params.m_restore.m_have_License = False And params.m_restore.m_have_Settings = False And params.m_restore.m_have_IncomingMethods = False And params.m_restore.m_have_OutgoingMethods = False And params.m_restore.m_have_Mail2FaxRules = False And params.m_restore.m_have_Database = False And params.m_restore.m_have_SentFaxes = False And params.m_restore.m_have_ReceivedFaxes = False Then
                                MsgBox(strL_Page_RestorePath_Msg_Text_BackupNotDetected, MsgBoxStyle.Exclamation, strL_Page_RestorePath_Msg_Caption_BackupNotDetected)
                                SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                                Return True
                            End If
                        End If
                        '------------------------------------------------

                    Case PSN_WIZBACK
                        '------------------------------------------------
                        SetWindowLong(hwndDlg, DWL_MSGRESULT, IDD_BACKUPOROPTIONS)
                        ' The sheet's own Back would follow its page order. Returning True with
                        ' the page ID set above sends the wizard to the backup-or-restore page,
                        ' the page whose Next routed it here.
                        Return True
                        '-------------------------------------------------

                End Select

            Case WM_COMMAND

                Select Case LOWORD(wParam)

                    Case Page_RestorePath_ButtonBrowse

                        Select Case HIWORD(wParam)

                            Case BN_CLICKED

                                ' Browse works as on page 3, reading the current text as the
                                ' starting folder.
                                i = SendMessage(GetDlgItem(hwndDlg, Page_RestorePath_Path_BackupFolder), WM_GETTEXTLENGTH, 0, 0)
                                If i > 0 Then
                                    txt = StrDup(i + 1, vbNullChar)
                                    SendMessage_String(GetDlgItem(hwndDlg, Page_RestorePath_Path_BackupFolder), WM_GETTEXT, i + 1, txt)
                                    txt = Trim(Left(txt, i))
                                End If

                                If sys_WinVista = True Then
                                    Using fsd As New ISelectFolderDialog
                                        If Len(txt) > 0 Then
                                            If IO.Directory.Exists(txt) Then fsd.InitialFolder = txt
                                        End If
                                        If fsd.ShowDialog(GetParent(hwndDlg)) = DialogResult.OK Then
                                            SendMessage_String(GetDlgItem(hwndDlg, Page_RestorePath_Path_BackupFolder), WM_SETTEXT, 0, fsd.Folder)
                                        End If
                                    End Using
                                Else
                                    txt = GetBrowseForFolder(GetParent(hwndDlg), txt, strL_Page_RestorePath_dlg_SelectFolder)
                                    If txt <> "" Then SendMessage_String(GetDlgItem(hwndDlg, Page_RestorePath_Path_BackupFolder), WM_SETTEXT, 0, txt)
                                End If

                        End Select

                End Select

        End Select

        Return False

    End Function
    ''' <summary>
    ''' On each activation, the restore options page enables only the items page 5 detected. On the
    ''' first Next it records the checks, refuses an empty set, then locks the page and starts
    ''' TimerRestore. The enabled state of Text_Main tells that first Next apart from a later one.
    ''' </summary>
    Private Function IntPage6DlgProc(ByVal hwndDlg As IntPtr, ByVal uMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean

        Select Case uMsg

            Case WM_INITDIALOG

                If sys_WinVista = True Then

                    hFont_Page6 = New Drawing.Font("Segoe UI", 9).ToHfont

                    SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Text_Main), WM_SETFONT, hFont_Page6, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_LicenseKey), WM_SETFONT, hFont_Page6, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Settings), WM_SETFONT, hFont_Page6, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_IncomingMethods), WM_SETFONT, hFont_Page6, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_OutgoingMethods), WM_SETFONT, hFont_Page6, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Mail2FaxRules), WM_SETFONT, hFont_Page6, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Database), WM_SETFONT, hFont_Page6, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_SentFaxes), WM_SETFONT, hFont_Page6, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_ReceivedFaxes), WM_SETFONT, hFont_Page6, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Text_RestoreProgress), WM_SETFONT, hFont_Page6, 0)
                    SendMessage(GetDlgItem(hwndDlg, 1078), WM_SETFONT, hFont_Page6, 0)

                End If

                'set checkbox settings

                SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_LicenseKey), BM_SETCHECK, 0, 0)

                ' Initially every item except the license is checked; activation then clears any
                ' box whose item is missing.
                SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Settings), BM_SETCHECK, 1, 0)
                SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_IncomingMethods), BM_SETCHECK, 1, 0)
                SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_OutgoingMethods), BM_SETCHECK, 1, 0)
                SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Mail2FaxRules), BM_SETCHECK, 1, 0)
                SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Database), BM_SETCHECK, 1, 0)
                SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_SentFaxes), BM_SETCHECK, 1, 0)
                SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_ReceivedFaxes), BM_SETCHECK, 1, 0)

                'set text 

                SendMessage_String(GetDlgItem(hwndDlg, Page_RestoreOptions_Text_Main), WM_SETTEXT, 0, strL_Page_RestoreOptions_Text_Main)
                SendMessage_String(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_LicenseKey), WM_SETTEXT, 0, strL_Page_RestoreOptions_Option_LicenseKey)
                SendMessage_String(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Settings), WM_SETTEXT, 0, strL_Page_RestoreOptions_Option_Settings)
                SendMessage_String(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_IncomingMethods), WM_SETTEXT, 0, strL_Page_RestoreOptions_Option_IncomingMethods)
                SendMessage_String(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_OutgoingMethods), WM_SETTEXT, 0, strL_Page_RestoreOptions_Option_OutgoingMethods)
                SendMessage_String(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Mail2FaxRules), WM_SETTEXT, 0, strL_Page_RestoreOptions_Option_Mail2FaxRules)
                SendMessage_String(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Database), WM_SETTEXT, 0, strL_Page_RestoreOptions_Option_Database)
                SendMessage_String(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_SentFaxes), WM_SETTEXT, 0, strL_Page_RestoreOptions_Option_SentFaxes)
                SendMessage_String(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_ReceivedFaxes), WM_SETTEXT, 0, strL_Page_RestoreOptions_Option_ReceivedFaxes)
                SendMessage_String(GetDlgItem(hwndDlg, Page_RestoreOptions_Text_RestoreProgress), WM_SETTEXT, 0, strL_Page_RestoreOptions_Text_RestoreProgress)

            Case WM_DESTROY

                If sys_WinVista = True Then
                    DeleteObject(hFont_Page6)
                End If

            Case WM_NOTIFY

                Dim pNMHDR As NMHDR = CType(Marshal.PtrToStructure(lParam, GetType(NMHDR)), NMHDR)

                Select Case pNMHDR.code

                    Case PSN_SETACTIVE

                        ' All of the enabling below reruns on every activation. Coming back with a
                        ' different backup folder from page 5 therefore updates the boxes.
                        SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, 3)

                        'enable / disable checkbox
                        If params.m_restore.m_have_License = True Then
                            EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_LicenseKey), True)
                        Else
                            EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_LicenseKey), False)
                        End If
                        ' The license box is unchecked on every activation, even when it is
                        ' enabled, so restoring a license always takes an explicit check.
                        SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_LicenseKey), BM_SETCHECK, 0, 0)

                        ' Items that are present keep their earlier check state when the user
                        ' returns to this page. Missing items are disabled and cleared, so their
                        ' flags read False on Next.
                        If params.m_restore.m_have_Settings = True Then
                            EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Settings), True)
                        Else
                            EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Settings), False)
                            SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Settings), BM_SETCHECK, 0, 0)
                        End If

                        If params.m_restore.m_have_IncomingMethods = True Then
                            EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_IncomingMethods), True)
                        Else
                            EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_IncomingMethods), False)
                            SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_IncomingMethods), BM_SETCHECK, 0, 0)
                        End If

                        If params.m_restore.m_have_OutgoingMethods = True Then
                            EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_OutgoingMethods), True)
                        Else
                            EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_OutgoingMethods), False)
                            SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_OutgoingMethods), BM_SETCHECK, 0, 0)
                        End If

                        If params.m_restore.m_have_Mail2FaxRules = True Then
                            EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Mail2FaxRules), True)
                        Else
                            EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Mail2FaxRules), False)
                            SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Mail2FaxRules), BM_SETCHECK, 0, 0)
                        End If

                        If params.m_restore.m_have_Database = True Then
                            EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Database), True)
                        Else
                            EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Database), False)
                            SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Database), BM_SETCHECK, 0, 0)
                        End If

                        If params.m_restore.m_have_SentFaxes = True Then
                            EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_SentFaxes), True)
                        Else
                            EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_SentFaxes), False)
                            SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_SentFaxes), BM_SETCHECK, 0, 0)
                        End If

                        If params.m_restore.m_have_ReceivedFaxes = True Then
                            EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_ReceivedFaxes), True)
                        Else
                            EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_ReceivedFaxes), False)
                            SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_ReceivedFaxes), BM_SETCHECK, 0, 0)
                        End If

                    Case PSN_WIZNEXT

                        If IsWindowEnabled(GetDlgItem(hwndDlg, Page_RestoreOptions_Text_Main)) = True Then 'restore phase

                            ' Disabled boxes are read too; they were cleared on activation, so
                            ' they yield False.
                            params.m_restore.m_restore_License = SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_LicenseKey), BM_GETCHECK, 0, 0) And BST_CHECKED
                            params.m_restore.m_restore_Settings = SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Settings), BM_GETCHECK, 0, 0) And BST_CHECKED
                            params.m_restore.m_restore_IncomingMethods = SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_IncomingMethods), BM_GETCHECK, 0, 0) And BST_CHECKED
                            params.m_restore.m_restore_OutgoingMethods = SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_OutgoingMethods), BM_GETCHECK, 0, 0) And BST_CHECKED
                            params.m_restore.m_restore_Mail2FaxRules = SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Mail2FaxRules), BM_GETCHECK, 0, 0) And BST_CHECKED
                            params.m_restore.m_restore_Database = SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Database), BM_GETCHECK, 0, 0) And BST_CHECKED
                            params.m_restore.m_restore_SentFaxes = SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_SentFaxes), BM_GETCHECK, 0, 0) And BST_CHECKED
                            params.m_restore.m_restore_ReceivedFaxes = SendMessage(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_ReceivedFaxes), BM_GETCHECK, 0, 0) And BST_CHECKED

                            ' With at least one box checked, the restore starts. With none
                            ' checked, the message is shown and the wizard stays on the page.
                            If params.m_restore.m_restore_License = False And params.m_restore.m_restore_Settings = False And params.m_restore.m_restore_IncomingMethods = False And params.m_restore.m_restore_OutgoingMethods = False And params.m_restore.m_restore_Mail2FaxRules = False And params.m_restore.m_restore_Database = False And params.m_restore.m_restore_SentFaxes = False And params.m_restore.m_restore_ReceivedFaxes = False Then

                                MsgBox(strL_Page_RestoreOptions_Msg_Text_SelectItem, MsgBoxStyle.Exclamation, strL_Page_RestoreOptions_Msg_Caption_SelectItem)
                                SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)
                                Return True

                            Else

                                ' The Next handler tests whether Text_Main is enabled, so a Next
                                ' that follows the restore skips this block and lets the sheet
                                ' move on.
                                EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Text_Main), False)
                                EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_LicenseKey), False)
                                EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Settings), False)
                                EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_IncomingMethods), False)
                                EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_OutgoingMethods), False)
                                EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Mail2FaxRules), False)
                                EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_Database), False)
                                EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_SentFaxes), False)
                                EnableWindow(GetDlgItem(hwndDlg, Page_RestoreOptions_Option_ReceivedFaxes), False)

                                ' The buttons are switched off for the duration exactly as on page
                                ' 3, and Action_Restore switches them back when done.
                                SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, 0)

                                If sys_WinVista = True Then
                                    SendMessage(GetParent(hwndDlg), PSM_ENABLEWIZBUTTONS, 0, 16)
                                Else
                                    EnableWindow(GetDlgItem(GetParent(hwndDlg), 2), False)
                                End If

                                SetWindowLong(hwndDlg, DWL_MSGRESULT, -1)

                                ' This follows the same one-shot timer pattern as page 3. The tick
                                ' runs after this notification returns, and Tag hands the page
                                ' handle to Action_Restore.
                                TimerRestore = New Windows.Forms.Timer
                                TimerRestore.Tag = hwndDlg
                                TimerRestore.Enabled = True

                                Return True

                            End If

                        End If

                End Select

        End Select

        Return False

    End Function


    ''' <summary>
    ''' On activation, the restore completed page shows the backup folder, shortened as on page 4,
    ''' and one line per restored item from the m_restore_ flags.
    ''' </summary>
    Private Function IntPage7DlgProc(ByVal hwndDlg As IntPtr, ByVal uMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean

        Dim txt As String
        Dim max_path_len As Integer
        Dim short_path As String

        Select Case uMsg

            Case WM_INITDIALOG

                If sys_WinVista = False Then

                    hFontBigBold_Page7 = New Drawing.Font("Verdana", 12, FontStyle.Bold).ToHfont

                    SendMessage(GetDlgItem(hwndDlg, Page_RestoreCompleted_HeaderTitle), WM_SETFONT, hFontBigBold_Page7, 0)

                    SendMessage_String(GetDlgItem(hwndDlg, Page_RestoreCompleted_HeaderTitle), WM_SETTEXT, 0, strL_Page_RestoreCompleted_HeaderTitle)

                Else

                    hFont_Page7 = New Drawing.Font("Segoe UI", 9).ToHfont

                    SendMessage(GetDlgItem(hwndDlg, Page_RestoreCompleted_Text_Main), WM_SETFONT, hFont_Page7, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_RestoreCompleted_Text_RestoreFrom), WM_SETFONT, hFont_Page7, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_RestoreCompleted_Path_RestoreFrom), WM_SETFONT, hFont_Page7, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_RestoreCompleted_Text_Contents), WM_SETFONT, hFont_Page7, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_RestoreCompleted_Contents), WM_SETFONT, hFont_Page7, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_RestoreCompleted_Text_ToCloseWizardClickFinish), WM_SETFONT, hFont_Page7, 0)

                End If

                SendMessage_String(GetDlgItem(hwndDlg, Page_RestoreCompleted_Text_Main), WM_SETTEXT, 0, strL_Page_RestoreCompleted_Text_Main)
                SendMessage_String(GetDlgItem(hwndDlg, Page_RestoreCompleted_Text_RestoreFrom), WM_SETTEXT, 0, strL_Page_RestoreCompleted_Text_RestoreFrom)
                SendMessage_String(GetDlgItem(hwndDlg, Page_RestoreCompleted_Text_Contents), WM_SETTEXT, 0, strL_Page_RestoreCompleted_Text_Contents)
                SendMessage_String(GetDlgItem(hwndDlg, Page_RestoreCompleted_Text_ToCloseWizardClickFinish), WM_SETTEXT, 0, strL_Page_RestoreCompleted_Text_ToCloseWizardClickFinish)


            Case WM_DESTROY

                If sys_WinVista = False Then
                    DeleteObject(hFontBigBold_Page7)
                Else
                    DeleteObject(hFont_Page7)
                End If

            Case WM_NOTIFY

                Dim pNMHDR As NMHDR = CType(Marshal.PtrToStructure(lParam, GetType(NMHDR)), NMHDR)

                Select Case pNMHDR.code

                    Case PSN_SETACTIVE

                        SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, 4)

                        ' The shortening is the same as on page 4. For example, a 40-character
                        ' folder on pre-Vista (limit 35) becomes 3 + 4 + 31 = 38 characters.
                        max_path_len = If(sys_WinVista = True, 55, 35)

                        If Len(params.m_restore.m_folder) > max_path_len Then
                            short_path = Left(params.m_restore.m_folder, 3) & "... " & Right(params.m_restore.m_folder, max_path_len - 4)
                            SendMessage_String(GetDlgItem(hwndDlg, Page_RestoreCompleted_Path_RestoreFrom), WM_SETTEXT, 0, short_path)
                        Else
                            SendMessage_String(GetDlgItem(hwndDlg, Page_RestoreCompleted_Path_RestoreFrom), WM_SETTEXT, 0, params.m_restore.m_folder)
                        End If

                        txt = ""

                        ' Only the user's checks are listed; the list does not show whether each
                        ' step found its source files.
                        If params.m_restore.m_restore_License = True Then
                            txt = AddUsingDelimiter(strL_Page_RestoreCompleted_Contents_LicenseKey, txt, vbNewLine)
                        End If

                        If params.m_restore.m_restore_Settings = True Then
                            txt = AddUsingDelimiter(strL_Page_RestoreCompleted_Contents_Settings, txt, vbNewLine)
                        End If

                        If params.m_restore.m_restore_IncomingMethods = True Then
                            txt = AddUsingDelimiter(strL_Page_RestoreCompleted_Contents_IncomingMethods, txt, vbNewLine)
                        End If

                        If params.m_restore.m_restore_OutgoingMethods = True Then
                            txt = AddUsingDelimiter(strL_Page_RestoreCompleted_Contents_OutgoingMethods, txt, vbNewLine)
                        End If

                        If params.m_restore.m_restore_Mail2FaxRules = True Then
                            txt = AddUsingDelimiter(strL_Page_RestoreCompleted_Contents_Mail2FaxRules, txt, vbNewLine)
                        End If

                        If params.m_restore.m_restore_Database = True Then
                            txt = AddUsingDelimiter(strL_Page_RestoreCompleted_Contents_Database, txt, vbNewLine)
                        End If

                        If params.m_restore.m_restore_SentFaxes = True Then
                            txt = AddUsingDelimiter(strL_Page_RestoreCompleted_Contents_SentFaxes, txt, vbNewLine)
                        End If

                        If params.m_restore.m_restore_ReceivedFaxes = True Then
                            txt = AddUsingDelimiter(strL_Page_RestoreCompleted_Contents_ReceivedFaxes, txt, vbNewLine)
                        End If

                        ' When nothing was restored the box gets an empty string, but page 6
                        ' refuses that case before any restore runs.
                        SendMessage_String(GetDlgItem(hwndDlg, Page_RestoreCompleted_Contents), WM_SETTEXT, 0, txt)
                        '------------------------------------------------

                End Select

        End Select

        Return False

    End Function

    ''' <summary>
    ''' The cannot-continue page shows either the not-installed text or a version message, and Back
    ''' returns to the welcome page.
    ''' </summary>
    Private Function IntPage8DlgProc(ByVal hwndDlg As IntPtr, ByVal uMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean

        Select Case uMsg

            Case WM_INITDIALOG

                ' Only pre-Vista systems get the header title and bold font here. The other texts
                ' are set on every activation instead of at init.
                If sys_WinVista = False Then

                    hFontBigBold_Page8 = New Drawing.Font("Verdana", 12, FontStyle.Bold).ToHfont

                    SendMessage(GetDlgItem(hwndDlg, Page_CannotContinue_HeaderTitle), WM_SETFONT, hFontBigBold_Page8, 0)
                    SendMessage_String(GetDlgItem(hwndDlg, Page_CannotContinue_HeaderTitle), WM_SETTEXT, 0, strL_Page_CannotContinue_HeaderTitle)

                Else

                    hFont_Page8 = New Drawing.Font("Segoe UI", 9).ToHfont

                    SendMessage(GetDlgItem(hwndDlg, Page_CannotContinue_Text_Main), WM_SETFONT, hFont_Page8, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_CannotContinue_Path_FoundSolmeNexVersion), WM_SETFONT, hFont_Page8, 0)
                    SendMessage(GetDlgItem(hwndDlg, Page_CannotContinue_Text_ToCloseWizardClickFinish), WM_SETFONT, hFont_Page8, 0)

                End If

            Case WM_DESTROY

                If sys_WinVista = False Then
                    DeleteObject(hFontBigBold_Page8)
                Else
                    DeleteObject(hFont_Page8)
                End If

            Case WM_NOTIFY

                Dim pNMHDR As NMHDR = CType(Marshal.PtrToStructure(lParam, GetType(NMHDR)), NMHDR)

                Select Case pNMHDR.code

                    Case PSN_SETACTIVE

                        SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, 5)

                        ' With no install path, the not-installed text is shown and the version
                        ' control is emptied by passing Nothing.
                        If Len(path_App) = 0 Then
                            SendMessage_String(GetDlgItem(hwndDlg, Page_CannotContinue_Text_Main), WM_SETTEXT, 0, strL_Page_CannotContinue_Text_Main)
                            SendMessage_String(GetDlgItem(hwndDlg, Page_CannotContinue_Path_FoundSolmeNexVersion), WM_SETTEXT, 0, Nothing)
                        Else
                            ' With an install path known, the main text is built here from
                            ' app_Version and is not taken from the language file.
                            SendMessage_String(GetDlgItem(hwndDlg, Page_CannotContinue_Text_Main), WM_SETTEXT, 0, "SolmeNex T.38 Console version " & app_Version & " has been detected. The minimum supported version is 9.1.1")
                        End If

                        SendMessage_String(GetDlgItem(hwndDlg, Page_CannotContinue_Text_ToCloseWizardClickFinish), WM_SETTEXT, 0, strL_Page_CannotContinue_Text_ToCloseWizardClickFinish)
                        '------------------------------------------------

                    Case PSN_WIZBACK
                        '------------------------------------------------

                        If sys_WinVista = True Then
                            ' Back picks the welcome template for the running OS, just as page 0
                            ' picks this page's template.
                            SetWindowLong(hwndDlg, DWL_MSGRESULT, IDD_WELCOME)
                        Else
                            SetWindowLong(hwndDlg, DWL_MSGRESULT, IDD_WELCOMEnoVista)
                        End If

                        ' Returning True makes the sheet use the page ID set above rather than its
                        ' own Back target.
                        Return True
                        '------------------------------------------------

                End Select

        End Select

        Return False

    End Function

    ''' <summary>
    ''' This is the property-sheet callback. Before the sheet window is created, it strips
    ''' WS_SYSMENU from the sheet's dialog template. After creation, it strips the style from the
    ''' live window on Vista and adds a child window through CreateTheButton.
    ''' </summary>
    Private Function PropSheetProcMy(ByVal hwndDlg As IntPtr, ByVal uMsg As Integer, ByVal lParam As IntPtr) As Integer

        ' One-element arrays serve as Marshal.Copy buffers, one for a 32-bit style value and one
        ' for a 16-bit signature word.
        Dim dlgStyle() As Integer = New Integer(0) {}
        Dim dlgSignature() As Short = New Short(0) {}

        Select Case uMsg

            Case PSCB_PRECREATE

                ' Pointer arithmetic uses ToInt64 in 64-bit processes, because ToInt32 throws
                ' OverflowException for an address that does not fit in 32 bits.
                If IntPtr.Size = 8 Then
                    Marshal.Copy(New IntPtr(lParam.ToInt64() + 2), dlgSignature, 0, 1)
                Else
                    Marshal.Copy(New IntPtr(lParam.ToInt32() + 2), dlgSignature, 0, 1)
                End If

                ' The 16-bit word at offset 2 of the template is tested. Anything other than -1
                ' means the template is read and rewritten as a whole m_PropertySheet.DLGTEMPLATE
                ' structure. A value of -1 means the style is patched in place as the 32-bit value
                ' at offset 12.
                If dlgSignature(0) <> -1 Then
                    Dim dlg As m_PropertySheet.DLGTEMPLATE = CType(Marshal.PtrToStructure(lParam, GetType(m_PropertySheet.DLGTEMPLATE)), m_PropertySheet.DLGTEMPLATE)
                    dlg.style = (dlg.style And (Not WS_SYSMENU))
                    ' The target is the sheet's own template memory, and fDeleteOld set to False
                    ' writes into it without freeing anything first.
                    Marshal.StructureToPtr(dlg, lParam, False)
                Else
                    If IntPtr.Size = 8 Then
                        Marshal.Copy(New IntPtr(lParam.ToInt64() + 12), dlgStyle, 0, 1)
                    Else
                        Marshal.Copy(New IntPtr(lParam.ToInt32() + 12), dlgStyle, 0, 1)
                    End If
                    ' Only the WS_SYSMENU bit is cleared; every other style bit is written back
                    ' unchanged.
                    dlgStyle(0) = (dlgStyle(0) And (Not WS_SYSMENU))
                    If IntPtr.Size = 8 Then
                        Marshal.Copy(dlgStyle, 0, New IntPtr(lParam.ToInt64() + 12), 1)
                    Else
                        Marshal.Copy(dlgStyle, 0, New IntPtr(lParam.ToInt32() + 12), 1)
                    End If
                End If

            Case PSCB_INITIALIZED

                ' On Vista and later, the style is also cleared on the created window, read and
                ' written back through GWL_STYLE.
                If sys_WinVista = True Then
                    SetWindowLong(hwndDlg, GWL_STYLE, GetWindowLong(hwndDlg, GWL_STYLE) And (Not WS_SYSMENU))
                End If

                ' This gives the sheet a child window titled with
                ' ModuleFindWindow.WINDOWTITLE_BACKUP_RESTORE_WIZARD_CHILD, with zero position and
                ' size.
                CreateTheButton(hwndDlg, 0, 0, 0, 0, &H40000001, ModuleFindWindow.WINDOWTITLE_BACKUP_RESTORE_WIZARD_CHILD)

        End Select

        ' The callback returns 0 for every message.
        Return 0

    End Function

    ''' <summary>
    ''' This is a one-shot handler: the timer is stopped first so no further tick arrives, then the
    ''' backup runs and the timer is released.
    ''' </summary>
    Private Sub TimerBackup_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerBackup.Tick

        TimerBackup.Enabled = False

        ' UnloadSolmeNexComponents is called again right before the copy, in addition to the
        ' conditional call in Main.
        UnloadSolmeNexComponents()
        ' Tag holds the page handle that page 3 stored, so Action_Backup can find the progress bar
        ' and move the wizard on.
        Call Action_Backup(CType(TimerBackup.Tag, IntPtr))

        TimerBackup.Dispose()

    End Sub

    ''' <summary>
    ''' This performs the backup from params.m_backup. Given a page handle, it drives that page's
    ''' progress bar and finishes by re-enabling the buttons and pressing one. With no handle, the
    ''' default, the same steps run without any UI updates.
    ''' </summary>
    Sub Action_Backup(Optional ByVal hwndDlg As IntPtr = Nothing)

        Dim hwndProgressBar As IntPtr

        Dim backupFolderPath As String
        Dim PrivateKey As String
        Dim LicenseName As String

        If hwndDlg <> IntPtr.Zero Then
            ' The first progress bar child of the page is used. If none is found, the handle stays
            ' zero and every progress update below is skipped.
            hwndProgressBar = FindWindowEx(hwndDlg, IntPtr.Zero, "msctls_progress32", Nothing)
            ' The range runs from 0 to GetNumberOfSteps_Backup, which must count exactly the
            ' increments this routine makes, so that the bar reaches its end on the last step.
            SetProrressRange(hwndProgressBar, 0, GetNumberOfSteps_Backup) 'progress bar
        End If

        'create backup path
        backupFolderPath = IO.Path.Combine(params.m_backup.m_location, params.m_backup.m_folder)
        ' Page 3 has made the folder already and refused a place where it cannot be made. A
        ' failure here is ignored, and the later steps are still attempted.
        If Not IO.Directory.Exists(backupFolderPath) Then
            Try
                IO.Directory.CreateDirectory(backupFolderPath)
            Catch

            End Try
        End If

        ' Each block runs when its own flag or m_save_All is set, which matches the contents list
        ' page 4 shows.
        If params.m_backup.m_save_License = True Or params.m_backup.m_save_All = True Then

            PrivateKey = ""
            LicenseName = ""

            PrivateKey = My7_Get_RegistrationInformation_Key(IO.Path.Combine(path_App, "License.dll"), 0)
            LicenseName = My7_Get_RegistrationInformation_Name(IO.Path.Combine(path_App, "License.dll"), 0)

            ' License.ini is written only when both the key and the registration name are
            ' non-blank. Otherwise no license file appears and page 5 will not detect a license,
            ' yet the progress step still counts.
            If Len(Trim(PrivateKey)) > 0 AndAlso Len(Trim(LicenseName)) > 0 Then

                ' Version, RegInfo and Key are the values that page 5 and Action_Restore read
                ' back, and Version must equal app_VersionMajor at restore time.
                WritePrivateProfileString("License", "Version", app_VersionMajor, IO.Path.Combine(backupFolderPath, "License.ini"))
                WritePrivateProfileString("License", "SystemID", My7_Get_HardwareIDEx(IO.Path.Combine(path_App, "License.dll"), 2), IO.Path.Combine(backupFolderPath, "License.ini"))
                WritePrivateProfileString("License", "RegInfo", LicenseName, IO.Path.Combine(backupFolderPath, "License.ini"))
                WritePrivateProfileString("License", "Key", PrivateKey, IO.Path.Combine(backupFolderPath, "License.ini"))

            End If
            ' Each increment reads the current position and sets it one higher. The bar advances
            ' once per step whether the step copied anything or not.
            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar
        End If

        If params.m_backup.m_save_Settings = True Or params.m_backup.m_save_All = True Then

            ' Copy failures inside Try blocks are ignored, so the later steps still run.
            If IO.File.Exists(IO.Path.Combine(path_AppData, "settings.ini")) Then
                Try
                    IO.File.Copy(IO.Path.Combine(path_AppData, "settings.ini"), IO.Path.Combine(backupFolderPath, "settings.ini"), True)
                Catch

                End Try
            End If
            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

            If IO.File.Exists(IO.Path.Combine(path_AppData, "EmailTemplates.ini")) Then
                Try
                    IO.File.Copy(IO.Path.Combine(path_AppData, "EmailTemplates.ini"), IO.Path.Combine(backupFolderPath, "EmailTemplates.ini"), True)
                Catch

                End Try
            End If
            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

            If IO.Directory.Exists(IO.Path.Combine(path_AppData, "Language")) Then
                ' Page 5 detects settings by a Language folder in the backup as well as by the two
                ' ini files.
                ShellCopyFileFolder(IO.Path.Combine(path_AppData, "Language"), backupFolderPath, False, False, True, True, True, True)
            End If
            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

        End If

        If params.m_backup.m_save_IncomingMethods = True Or params.m_backup.m_save_All = True Then

            ' Each registry key is saved to a file only when it exists. The .dat names here are
            ' the ones page 5 checks and Action_Restore loads back.
            If IsRegistryKeyExists(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Console\IncomingMethods", False, True) Then
                RegistrySaveKey(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Console\IncomingMethods", IO.Path.Combine(backupFolderPath, "IncomingMethods_conf.dat"), 0, False, True)
            End If
            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

        End If

        If params.m_backup.m_save_OutgoingMethods = True Or params.m_backup.m_save_All = True Then

            If IsRegistryKeyExists(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Console\OutgoingMethods", False, True) Then
                RegistrySaveKey(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Console\OutgoingMethods", IO.Path.Combine(backupFolderPath, "OutgoingMethods_conf.dat"), 0, False, True)
            End If
            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

        End If

        If params.m_backup.m_save_Mail2FaxRules = True Or params.m_backup.m_save_All = True Then

            If IsRegistryKeyExists(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Console\Mail2Fax", False, True) Then
                RegistrySaveKey(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Console\Mail2Fax", IO.Path.Combine(backupFolderPath, "Mail2Fax_conf.dat"), 0, False, True)
            End If
            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

        End If

        If params.m_backup.m_save_Database = True Or params.m_backup.m_save_All = True Then

            ' The database is read from log\solmenex.mdb but stored at the top of the backup
            ' folder, which is where page 5 checks for it. Action_Restore copies it back into log.
            If IO.File.Exists(IO.Path.Combine(path_AppData, "log\solmenex.mdb")) Then
                Try
                    IO.File.Copy(IO.Path.Combine(path_AppData, "log\solmenex.mdb"), IO.Path.Combine(backupFolderPath, "solmenex.mdb"), True)
                Catch

                End Try
            End If
            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

        End If

        If params.m_backup.m_save_Faxes = True Or params.m_backup.m_save_All = True Then

            ' The three folders count one step each, three in all, as GetNumberOfSteps_Backup
            ' assumes. On restore, fax maps to received faxes, and faxout and audioout map to sent
            ' items.
            If IO.Directory.Exists(IO.Path.Combine(path_AppData, "fax")) Then ShellCopyFileFolder(IO.Path.Combine(path_AppData, "fax"), backupFolderPath, False, False, True, True, True, True)
            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

            If IO.Directory.Exists(IO.Path.Combine(path_AppData, "faxout")) Then ShellCopyFileFolder(IO.Path.Combine(path_AppData, "faxout"), backupFolderPath, False, False, True, True, True, True)
            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

            If IO.Directory.Exists(IO.Path.Combine(path_AppData, "audioout")) Then ShellCopyFileFolder(IO.Path.Combine(path_AppData, "audioout"), backupFolderPath, False, False, True, True, True, True)
            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

        End If

        ' Without a page handle, the routine ends here with no changes to the wizard.
        If hwndDlg <> IntPtr.Zero Then

            ' This undoes page 3's lockdown: the buttons are set again, and the sheet change made
            ' there is reversed for the running OS.
            SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, 3)

            If sys_WinVista = True Then
                SendMessage(GetParent(hwndDlg), PSM_ENABLEWIZBUTTONS, 16, 16)
            Else
                EnableWindow(GetDlgItem(GetParent(hwndDlg), 2), True)
            End If

            ' Pressing the button from code lets the sheet continue on its own. A PSN_WIZNEXT that
            ' reaches page 3 now finds Browse disabled and falls through to the default handling.
            SendMessage(GetParent(hwndDlg), PSM_PRESSBUTTON, 1, 0)

        End If

    End Sub

    ''' <summary>
    ''' This counts the progress increments Action_Backup will make: license 1, settings 3, each
    ''' registry key 1, database 1, faxes 3.
    ''' </summary>
    Private Function GetNumberOfSteps_Backup() As Integer

        Dim n As Integer = 0

        If params.m_backup.m_save_All = True Then

            ' 11 is the sum of every block: 1 + 3 + 1 + 1 + 1 + 1 + 3.
            n = 11

        Else

            If params.m_backup.m_save_License = True Then
                n = n + 1
            End If

            If params.m_backup.m_save_Settings = True Then
                n = n + 3
            End If

            If params.m_backup.m_save_IncomingMethods = True Then
                n = n + 1
            End If

            If params.m_backup.m_save_OutgoingMethods = True Then
                n = n + 1
            End If

            If params.m_backup.m_save_Mail2FaxRules = True Then
                n = n + 1
            End If

            If params.m_backup.m_save_Database = True Then
                n = n + 1
            End If

            If params.m_backup.m_save_Faxes = True Then
                n = n + 3
            End If

        End If

        Return n

    End Function

    ''' <summary>
    ''' This follows the same one-shot pattern as TimerBackup_Tick, for the restore.
    ''' </summary>
    Private Sub TimerRestore_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerRestore.Tick

        TimerRestore.Enabled = False

        UnloadSolmeNexComponents()
        Call Action_Restore(CType(TimerRestore.Tag, IntPtr))

        TimerRestore.Dispose()

    End Sub

    ''' <summary>
    ''' This restores the items flagged in params.m_restore from params.m_restore.m_folder into
    ''' path_AppData, the license store and the registry, then resets access with Action_SetAccess.
    ''' Progress and the final wizard navigation work as in Action_Backup, and most steps skip a
    ''' source that is missing.
    ''' </summary>
    Sub Action_Restore(Optional ByVal hwndDlg As IntPtr = Nothing)

        Dim hwndProgressBar As IntPtr

        Dim version As Integer
        Dim LicenseKey As String
        Dim LicenseKey_Solution As String
        Dim path_FaxOut As String
        Dim path_FaxInbox_sip As String
        Dim path_FaxInbox_h323 As String
        Dim path_FaxInbox_capi As String
        Dim path_FaxInbox_g711 As String
        Dim VersionCurrentBD As String

        If hwndDlg <> IntPtr.Zero Then
            hwndProgressBar = FindWindowEx(hwndDlg, IntPtr.Zero, "msctls_progress32", Nothing)
            SetProrressRange(hwndProgressBar, 0, GetNumberOfSteps_Restore) 'progress bar
        End If

        If params.m_restore.m_restore_License = True Then

            version = GetPrivateProfileInt("License", "Version", 0, IO.Path.Combine(params.m_restore.m_folder, "License.ini"))

            ' The version and key checks of page 5 are repeated here against the same License.ini,
            ' so a file changed between the pages is checked again.
            If version = app_VersionMajor Then

                LicenseKey_Solution = ReadIni("License", "Key", "", IO.Path.Combine(params.m_restore.m_folder, "License.ini"))
                LicenseKey = ReadIni("License", "RegInfo", "", IO.Path.Combine(params.m_restore.m_folder, "License.ini"))

                If Len(Trim(LicenseKey_Solution)) > 0 And Len(Trim(LicenseKey)) > 0 Then

                    If My7_Check_Key(IO.Path.Combine(path_App, "License.dll"), LicenseKey_Solution, LicenseKey) Then

                        ' The three My7_Remove_Key calls are made only after My7_Check_Key accepts
                        ' the backup key, and they come before My7_Check_KeyAndDecrypt with the
                        ' restored values.
                        My7_Remove_Key(IO.Path.Combine(path_App, "License.dll"), 2)
                        My7_Remove_Key(IO.Path.Combine(path_App, "License.dll"), 3)
                        My7_Remove_Key(IO.Path.Combine(path_App, "License.dll"), 4)
                        My7_Check_KeyAndDecrypt(IO.Path.Combine(path_App, "License.dll"), LicenseKey_Solution, LicenseKey, True)

                    End If

                End If

            End If

            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

        End If

        ' Settings take three progress steps: settings.ini, EmailTemplates.ini and the Language
        ' folder, each counted whether or not it was present.
        If params.m_restore.m_restore_Settings = True Then

            If IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "settings.ini")) Then

                ' The current machine's fax folder paths are read from the live settings.ini
                ' before it is overwritten, defaulting to faxout or fax under path_AppData. They
                ' are written back below, so the restored settings keep this machine's folders.
                path_FaxOut = ReadIni("Send", "SendPath", IO.Path.Combine(path_AppData, "faxout"), IO.Path.Combine(path_AppData, "settings.ini"))
                ' A trailing backslash is dropped: D:\Faxes\ becomes D:\Faxes.
                If Right(path_FaxOut, 1) = "\" Then path_FaxOut = Left(path_FaxOut, Len(path_FaxOut) - 1)

                path_FaxInbox_sip = ReadIni("Options", "sip-fax-inboxpath", IO.Path.Combine(path_AppData, "fax"), IO.Path.Combine(path_AppData, "settings.ini"))
                If Right(path_FaxInbox_sip, 1) = "\" Then path_FaxInbox_sip = Left(path_FaxInbox_sip, Len(path_FaxInbox_sip) - 1)

                path_FaxInbox_h323 = ReadIni("Options", "h323-fax-inboxpath", IO.Path.Combine(path_AppData, "fax"), IO.Path.Combine(path_AppData, "settings.ini"))
                If Right(path_FaxInbox_h323, 1) = "\" Then path_FaxInbox_h323 = Left(path_FaxInbox_h323, Len(path_FaxInbox_h323) - 1)

                path_FaxInbox_capi = ReadIni("Options", "capi-fax-inboxpath", IO.Path.Combine(path_AppData, "fax"), IO.Path.Combine(path_AppData, "settings.ini"))
                If Right(path_FaxInbox_capi, 1) = "\" Then path_FaxInbox_capi = Left(path_FaxInbox_capi, Len(path_FaxInbox_capi) - 1)

                path_FaxInbox_g711 = ReadIni("Options", "capi-g711fax-inboxpath", IO.Path.Combine(path_AppData, "fax"), IO.Path.Combine(path_AppData, "settings.ini"))
                If Right(path_FaxInbox_g711, 1) = "\" Then path_FaxInbox_g711 = Left(path_FaxInbox_g711, Len(path_FaxInbox_g711) - 1)

                ' A settings.ini in the old format is converted into the live file by
                ' ConvertSettingsIni_8_3_1_To_9_1_1; anything else is copied over it.
                If IsOldIni_8_3_1(IO.Path.Combine(params.m_restore.m_folder, "settings.ini")) = True Then
                    ConvertSettingsIni_8_3_1_To_9_1_1(IO.Path.Combine(params.m_restore.m_folder, "settings.ini"), IO.Path.Combine(path_AppData, "settings.ini"), False, False)
                Else
                    Try
                        IO.File.Copy(IO.Path.Combine(params.m_restore.m_folder, "settings.ini"), IO.Path.Combine(path_AppData, "settings.ini"), True)
                    Catch

                    End Try
                End If

                ' Writing the saved paths after the copy or conversion overrides whatever paths
                ' the backup carried.
                WritePrivateProfileString("Send", "SendPath", path_FaxOut, IO.Path.Combine(path_AppData, "settings.ini"))
                WritePrivateProfileString("Options", "sip-fax-inboxpath", path_FaxInbox_sip, IO.Path.Combine(path_AppData, "settings.ini"))
                WritePrivateProfileString("Options", "h323-fax-inboxpath", path_FaxInbox_h323, IO.Path.Combine(path_AppData, "settings.ini"))
                WritePrivateProfileString("Options", "capi-fax-inboxpath", path_FaxInbox_capi, IO.Path.Combine(path_AppData, "settings.ini"))
                WritePrivateProfileString("Options", "capi-g711fax-inboxpath", path_FaxInbox_g711, IO.Path.Combine(path_AppData, "settings.ini"))

            End If
            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar


            ' Email templates follow the same convert-or-copy choice as settings.ini.
            If IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "EmailTemplates.ini")) Then
                If IsOldEmailTemplatesIni_8_3_1(IO.Path.Combine(params.m_restore.m_folder, "EmailTemplates.ini")) = True Then
                    ConvertEmailTemplatesIni_8_3_1_To_9_1_1(IO.Path.Combine(params.m_restore.m_folder, "EmailTemplates.ini"), IO.Path.Combine(path_AppData, "EmailTemplates.ini"))
                Else
                    Try
                        IO.File.Copy(IO.Path.Combine(params.m_restore.m_folder, "EmailTemplates.ini"), IO.Path.Combine(path_AppData, "EmailTemplates.ini"), True)
                    Catch

                    End Try
                End If
            End If

            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

            If IO.Directory.Exists(IO.Path.Combine(params.m_restore.m_folder, "Language")) Then
                ' A Language folder in the old format is skipped entirely. Only a current one is
                ' copied, after path_AppData is created if it is missing.
                If IsOldLanguageFiles_8_3_1(IO.Path.Combine(params.m_restore.m_folder, "Language")) = False Then
                    If Not IO.Directory.Exists(path_AppData) Then
                        Try
                            IO.Directory.CreateDirectory(path_AppData)
                        Catch

                        End Try
                    End If
                    ShellCopyFileFolder(IO.Path.Combine(params.m_restore.m_folder, "Language"), path_AppData, False, False, True, True, True, True)
                End If
            End If
            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

        End If

        If params.m_restore.m_restore_IncomingMethods = True Then

            If IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "IncomingMethods_conf.dat")) Then
                ' Each registry restore is followed by its conversion routine, which is called
                ' whenever the file existed, whatever format the data had.
                RegistryRestoreKey(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Console\IncomingMethods", IO.Path.Combine(params.m_restore.m_folder, "IncomingMethods_conf.dat"), False, True)
                ConvertIncomingMethods_8_3_1_To_9_1_1()
            End If
            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

        End If

        If params.m_restore.m_restore_OutgoingMethods = True Then

            If IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "OutgoingMethods_conf.dat")) Then
                RegistryRestoreKey(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Console\OutgoingMethods", IO.Path.Combine(params.m_restore.m_folder, "OutgoingMethods_conf.dat"), False, True)
                ConvertOutgoingMethods_8_3_1_To_9_1_1()
            End If
            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

        End If

        If params.m_restore.m_restore_Mail2FaxRules = True Then

            If IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "Mail2Fax_conf.dat")) Then
                RegistryRestoreKey(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Console\Mail2Fax", IO.Path.Combine(params.m_restore.m_folder, "Mail2Fax_conf.dat"), False, True)
                ConvertMail2FaxRules_8_3_1_To_9_1_1()
            End If
            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

        End If

        If params.m_restore.m_restore_Database = True Then

            ' The database is copied into the log folder under path_AppData, the place
            ' Action_Backup read it from.
            If IO.File.Exists(IO.Path.Combine(params.m_restore.m_folder, "solmenex.mdb")) Then

                ' The log folder is created when absent, because the copy target is
                ' log\solmenex.mdb. A failure here is ignored, and the copy below then fails
                ' inside its own Try.
                If Not IO.Directory.Exists(IO.Path.Combine(path_AppData, "log")) Then
                    Try
                        IO.Directory.CreateDirectory(IO.Path.Combine(path_AppData, "log"))
                    Catch

                    End Try
                End If

                Try
                    IO.File.Copy(IO.Path.Combine(params.m_restore.m_folder, "solmenex.mdb"), IO.Path.Combine(path_AppData, "log\solmenex.mdb"), True)
                Catch

                End Try

                ' After the copy, the database is opened, upgraded and path-corrected in this
                ' order, then closed; the update calls come after the connection made here.
                DataBaseConnect()

                ' UpdateBDOld is given the version reported by GetBDVersionOld. UpdateBD runs only
                ' when GetBDVersion reports one of the two versions named below.
                UpdateBDOld(GetBDVersionOld())

                VersionCurrentBD = GetBDVersion()
                If VersionCurrentBD = "7.1.1" Or VersionCurrentBD = "7.4.1" Then
                    UpdateBD(VersionCurrentBD)
                End If

                ' CorrectBDFilePaths runs after both upgrade calls and before the connection
                ' closes.
                CorrectBDFilePaths()

                DataBaseDisConnect()

            End If
            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

        End If

        ' Sent items take two progress steps: the faxout copy when that folder exists, then the
        ' audioout copy.
        If params.m_restore.m_restore_SentFaxes = True Then

            If IO.Directory.Exists(IO.Path.Combine(params.m_restore.m_folder, "faxout")) Then

                If Not IO.Directory.Exists(path_AppData) Then
                    Try
                        IO.Directory.CreateDirectory(path_AppData)
                    Catch

                    End Try
                End If

                ShellCopyFileFolder(IO.Path.Combine(params.m_restore.m_folder, "faxout"), path_AppData, False, False, True, True, True, True)

            End If
            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

            If Not IO.Directory.Exists(path_AppData) Then
                Try
                    IO.Directory.CreateDirectory(path_AppData)
                Catch

                End Try
            End If

            ShellCopyFileFolder(IO.Path.Combine(params.m_restore.m_folder, "audioout"), path_AppData, False, False, True, True, True, True)
            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

        End If

        If params.m_restore.m_restore_ReceivedFaxes = True Then

            If IO.Directory.Exists(IO.Path.Combine(params.m_restore.m_folder, "fax")) Then

                If Not IO.Directory.Exists(path_AppData) Then
                    Try
                        IO.Directory.CreateDirectory(path_AppData)
                    Catch

                    End Try
                End If

                ShellCopyFileFolder(IO.Path.Combine(params.m_restore.m_folder, "fax"), path_AppData, False, False, True, True, True, True)

            End If
            If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

        End If

        ' This runs on every restore, whatever was chosen, and it is the extra step
        ' GetNumberOfSteps_Restore adds at its end.
        Call Action_SetAccess()

        If hwndProgressBar <> IntPtr.Zero Then SendMessage(hwndProgressBar, PBM_SETPOS, SendMessage(hwndProgressBar, PBM_GETPOS, 0, 0) + 1, 0) 'progress bar

        ' This is the same ending as Action_Backup: the buttons are restored and the wizard
        ' advances. A PSN_WIZNEXT that reaches page 6 now finds Text_Main disabled.
        If hwndDlg <> IntPtr.Zero Then
            SendMessage(GetParent(hwndDlg), PSM_SETWIZBUTTONS, 0, 3)

            If sys_WinVista = True Then
                SendMessage(GetParent(hwndDlg), PSM_ENABLEWIZBUTTONS, 16, 16)
            Else
                EnableWindow(GetDlgItem(GetParent(hwndDlg), 2), True)
            End If

            SendMessage(GetParent(hwndDlg), PSM_PRESSBUTTON, 1, 0)
        End If

    End Sub
    ''' <summary>
    ''' This counts Action_Restore's increments: license 1, settings 3, each registry key 1,
    ''' database 1, sent 2, received 1, plus 1 for Action_SetAccess. With everything checked, that
    ''' is 12.
    ''' </summary>
    Private Function GetNumberOfSteps_Restore() As Integer

        Dim n As Integer = 0

        If params.m_restore.m_restore_License = True Then
            n = n + 1
        End If

        If params.m_restore.m_restore_Settings = True Then
            n = n + 3
        End If

        If params.m_restore.m_restore_IncomingMethods = True Then
            n = n + 1
        End If

        If params.m_restore.m_restore_OutgoingMethods = True Then
            n = n + 1
        End If

        If params.m_restore.m_restore_Mail2FaxRules = True Then
            n = n + 1
        End If

        If params.m_restore.m_restore_Database = True Then
            n = n + 1
        End If

        If params.m_restore.m_restore_SentFaxes = True Then
            n = n + 2
        End If

        If params.m_restore.m_restore_ReceivedFaxes = True Then
            n = n + 1
        End If

        ' The final step is counted unconditionally, because Action_SetAccess and its increment
        ' always run.
        n = n + 1

        Return n

    End Function

    ''' <summary>
    ''' This grants access on path_AppData through DoFullAccessFileFolder. Then, for each of the
    ''' three registry keys, it creates or opens the key, closes it at once, and grants access to it
    ''' through DoFullAccessRegistryEntry.
    ''' </summary>
    Sub Action_SetAccess()

        DoFullAccessFileFolder(path_AppData)

        Dim registryKey As IntPtr
        Dim dwDisposition As Integer
        Dim securityAttributes As SECURITY_ATTRIBUTES

        ' RegCreateKeyEx opens the key when it exists and creates it otherwise, so the key is
        ' there before the access call, even when nothing was restored into it. The handle is
        ' needed only for that and is closed right away.
        RegCreateKeyEx(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Console\IncomingMethods", 0, "", 0, 575, securityAttributes, registryKey, dwDisposition)
        RegCloseKey(registryKey)
        ' DoFullAccessRegistryEntry takes the path in MACHINE\ form rather than a hive handle and
        ' subkey.
        DoFullAccessRegistryEntry("MACHINE\SOFTWARE\SolmeNex\T38Console\IncomingMethods")

        RegCreateKeyEx(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Console\OutgoingMethods", 0, "", 0, 575, securityAttributes, registryKey, dwDisposition)
        RegCloseKey(registryKey)
        DoFullAccessRegistryEntry("MACHINE\SOFTWARE\SolmeNex\T38Console\OutgoingMethods")

        RegCreateKeyEx(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Console\Mail2Fax", 0, "", 0, 575, securityAttributes, registryKey, dwDisposition)
        RegCloseKey(registryKey)
        DoFullAccessRegistryEntry("MACHINE\SOFTWARE\SolmeNex\T38Console\Mail2Fax")

    End Sub

    ''' <summary>
    ''' This loads translated strings from path_Language when a language folder is set. In every
    ''' case it then makes unmanaged copies of the caption and header strings.
    ''' </summary>
    Private Sub ApplyLanguageSettings()

        ' The test is on path_LanguageFolder, but the strings are read from path_Language.
        If path_LanguageFolder <> "" Then

            ' ReadIni is used for titles, message captions and contents labels, and
            ' ReadIniMultiString for the remaining texts. The default in each call equals the
            ' field's initial English value, so a missing key leaves that text unchanged.
            strL_Caption = ReadIni("Form_Main", "Caption", "SolmeNex T.38 Console Backup or Restore Wizard", path_Language)

            strL_Page_Welcome_HeaderTitle = ReadIni("Page_Welcome", "HeaderTitle", "Welcome to the SolmeNex T.38 Console Backup or Restore Wizard", path_Language)
            strL_Page_Welcome_Text_Main = ReadIniMultiString("Page_Welcome", "Text_Main", "This wizard helps you back up or restore SolmeNex T.38 Console settings and files on your computer.", path_Language)
            strL_Page_Welcome_Text_ToContinueClickNext = ReadIniMultiString("Page_Welcome", "Text_ToContinueClickNext", "To continue, click Next.", path_Language)

            strL_Page_BackupOrRestore_HeaderTitle = ReadIni("Page_BackupOrRestore", "HeaderTitle", "Backup or Restore SolmeNex T.38 Console", path_Language)
            strL_Page_BackupOrRestore_HeaderSubTitle = ReadIniMultiString("Page_BackupOrRestore", "HeaderSubTitle", "You can back up settings and files, or restore them from a previous backup.", path_Language)
            strL_Page_BackupOrRestore_Text_Main = ReadIniMultiString("Page_BackupOrRestore", "Text_Main", "What do you want to do?", path_Language)
            strL_Page_BackupOrRestore_Option_Backup = ReadIniMultiString("Page_BackupOrRestore", "Option_Backup", "B&ack up SolmeNex T.38 Console settings and files", path_Language)
            strL_Page_BackupOrRestore_Option_Restore = ReadIniMultiString("Page_BackupOrRestore", "Option_Restore", "&Restore SolmeNex T.38 Console settings and files", path_Language)

            strL_Page_BackupOptions_HeaderTitle = ReadIni("Page_BackupOptions", "HeaderTitle", "What to Back Up", path_Language)
            strL_Page_BackupOptions_HeaderSubTitle = ReadIniMultiString("Page_BackupOptions", "HeaderSubTitle", "You can specify SolmeNex T.38 Console items you want to back up", path_Language)
            strL_Page_BackupOptions_Text_Main = ReadIniMultiString("Page_BackupOptions", "Text_Main", "What do you want to back up?", path_Language)
            strL_Page_BackupOptions_Option_All = ReadIniMultiString("Page_BackupOptions", "Option_All", "&All SolmeNex T.38 Console Settings and files created in program operations", path_Language)
            strL_Page_BackupOptions_Option_All_Text = ReadIniMultiString("Page_BackupOptions", "Option_All_Text", "Includes all settings (SIP, H.323, CAPI 2.0, Fax, E-mail), Incoming and Outgoing Methods (E-mail, Store in a folder, Print), Mail to Fax rules, License Key, sent and received faxes, audio messages and SolmeNex T.38 Console database.", path_Language)
            strL_Page_BackupOptions_Option_Choose = ReadIniMultiString("Page_BackupOptions", "Option_Choose", "&Let me choose what to back up", path_Language)
            strL_Page_BackupOptions_Option_Choose_LicenseKey = ReadIniMultiString("Page_BackupOptions", "Option_Choose_LicenseKey", "License Key", path_Language)
            strL_Page_BackupOptions_Option_Choose_Settings = ReadIniMultiString("Page_BackupOptions", "Option_Choose_Settings", "Settings (SIP, H.323, CAPI 2.0, Call Routing, Fax, E-mail etc... )", path_Language)
            strL_Page_BackupOptions_Option_Choose_IncomingMethods = ReadIniMultiString("Page_BackupOptions", "Option_Choose_IncomingMethods", "Incoming Methods (Route through e-mail, Store in a folder, Print)", path_Language)
            strL_Page_BackupOptions_Option_Choose_OutgoingMethods = ReadIniMultiString("Page_BackupOptions", "Option_Choose_OutgoingMethods", "Outgoing Methods (E-mail Delivery Receipts, Store in a folder, Print)", path_Language)
            strL_Page_BackupOptions_Option_Choose_Mail2FaxRules = ReadIniMultiString("Page_BackupOptions", "Option_Choose_Mail2FaxRules", "Mail to Fax Customization Rules", path_Language)
            strL_Page_BackupOptions_Option_Choose_Database = ReadIniMultiString("Page_BackupOptions", "Option_Choose_Database", "SolmeNex T.38 Console database", path_Language)
            strL_Page_BackupOptions_Option_Choose_SentAndReceivedFaxes = ReadIniMultiString("Page_BackupOptions", "Option_Choose_SentAndReceivedFaxes", "Sent and received faxes, audio messages", path_Language)

            strL_Page_BackupOptions_Msg_Caption_SelectItem = ReadIni("Page_BackupOptions", "Msg_Caption_SelectItem", "Select item", path_Language)
            strL_Page_BackupOptions_Msg_Text_SelectItem = ReadIniMultiString("Page_BackupOptions", "Msg_Text_SelectItem", "At least one item should be selected.", path_Language)

            strL_Page_BackupPathAndName_HeaderTitle = ReadIni("Page_BackupPathAndName", "HeaderTitle", "Backup Type, Destination, and Name", path_Language)
            strL_Page_BackupPathAndName_HeaderSubTitle = ReadIniMultiString("Page_BackupPathAndName", "HeaderSubTitle", "Your settings and files are stored in the destination you specify", path_Language)
            strL_Page_BackupPathAndName_Text_SelectBackupType = ReadIniMultiString("Page_BackupPathAndName", "Text_SelectBackupType", "&Select the backup type:", path_Language)
            strL_Page_BackupPathAndName_BackupType_Folder = ReadIniMultiString("Page_BackupPathAndName", "BackupType_Folder", "Folder", path_Language)
            strL_Page_BackupPathAndName_Text_ChoosePlace = ReadIniMultiString("Page_BackupPathAndName", "Text_ChoosePlace", "Choose a &place to save your backup:", path_Language)
            strL_Page_BackupPathAndName_ButtonBrowse = ReadIniMultiString("Page_BackupPathAndName", "ButtonBrowse", "Bro&wse...", path_Language)
            strL_Page_BackupPathAndName_Text_TypeFolderName = ReadIniMultiString("Page_BackupPathAndName", "Text_TypeFolderName", "T&ype a folder name for this backup:", path_Language)
            strL_Page_BackupPathAndName_Text_BackupProgress = ReadIniMultiString("Page_BackupPathAndName", "Text_BackupProgress", "Backup progress...", path_Language)
            strL_Page_BackupPathAndName_dlg_SelectFolder = ReadIniMultiString("Page_BackupPathAndName", "dlg_SelectFolder", "Choose a &place to save your backup:", path_Language)

            strL_Page_BackupPathAndName_Msg_Caption_SelectFolder = ReadIni("Page_BackupPathAndName", "Msg_Caption_SelectFolder", "Enter or select folder", path_Language)
            strL_Page_BackupPathAndName_Msg_Text_SelectFolder = ReadIniMultiString("Page_BackupPathAndName", "Msg_Text_SelectFolder", "The specified folder is empty.", path_Language)
            strL_Page_BackupPathAndName_Msg_Caption_InvalidFolder = ReadIni("Page_BackupPathAndName", "Msg_Caption_InvalidFolder", "Invalid folder", path_Language)
            strL_Page_BackupPathAndName_Msg_Text_InvalidFolder = ReadIniMultiString("Page_BackupPathAndName", "Msg_Text_InvalidFolder", "The specified folder is invalid or does not exist.", path_Language)
            strL_Page_BackupPathAndName_Msg_Caption_EnterFolderName = ReadIni("Page_BackupPathAndName", "Msg_Caption_EnterFolderName", "Enter folder name", path_Language)
            strL_Page_BackupPathAndName_Msg_Text_EnterFolderName = ReadIniMultiString("Page_BackupPathAndName", "Msg_Text_EnterFolderName", "The specified folder name is empty.", path_Language)
            strL_Page_BackupPathAndName_Msg_Caption_InvalidFolderName = ReadIni("Page_BackupPathAndName", "Msg_Caption_InvalidFolderName", "Invalid folder name", path_Language)
            strL_Page_BackupPathAndName_Msg_Text_InvalidFolderName = ReadIniMultiString("Page_BackupPathAndName", "Msg_Text_InvalidFolderName", "The folder name you entered is not valid.", path_Language)

            strL_Page_BackupCompleted_HeaderTitle = ReadIni("Page_BackupCompleted", "HeaderTitle", "Completing the SolmeNex T.38 Console Backup or Restore Wizard", path_Language)
            strL_Page_BackupCompleted_Text_Main = ReadIniMultiString("Page_BackupCompleted", "Text_Main", "SolmeNex T.38 Console backup has been successfully created. The following settings were used:", path_Language)
            strL_Page_BackupCompleted_Text_Location = ReadIniMultiString("Page_BackupCompleted", "Text_Location", "Location:", path_Language)
            strL_Page_BackupCompleted_Text_Folder = ReadIniMultiString("Page_BackupCompleted", "Text_Folder", "Folder:", path_Language)
            strL_Page_BackupCompleted_Text_Contents = ReadIniMultiString("Page_BackupCompleted", "Text_Contents", "Contents:", path_Language)
            strL_Page_BackupCompleted_Contents_LicenseKey = ReadIni("Page_BackupCompleted", "Contents_LicenseKey", "License Key", path_Language)
            strL_Page_BackupCompleted_Contents_Settings = ReadIni("Page_BackupCompleted", "Contents_Settings", "Settings", path_Language)
            strL_Page_BackupCompleted_Contents_IncomingMethods = ReadIni("Page_BackupCompleted", "Contents_IncomingMethods", "Incoming Methods", path_Language)
            strL_Page_BackupCompleted_Contents_OutgoingMethods = ReadIni("Page_BackupCompleted", "Contents_OutgoingMethods", "Outgoing Methods", path_Language)
            strL_Page_BackupCompleted_Contents_Mail2FaxRules = ReadIni("Page_BackupCompleted", "Contents_Mail2FaxRules", "Mail to Fax Rules", path_Language)
            strL_Page_BackupCompleted_Contents_Database = ReadIni("Page_BackupCompleted", "Contents_Database", "Database", path_Language)
            strL_Page_BackupCompleted_Contents_Faxes = ReadIni("Page_BackupCompleted", "Contents_Faxes", "Faxes and Audio Messages", path_Language)
            strL_Page_BackupCompleted_Text_ToSeeBackupFiles = ReadIniMultiString("Page_BackupCompleted", "Text_ToSeeBackupFiles", "To see your backup files, check the box below:", path_Language)
            strL_Page_BackupCompleted_Option_ShowBackupFiles = ReadIniMultiString("Page_BackupCompleted", "Option_ShowBackupFiles", "Show backup files", path_Language)
            strL_Page_BackupCompleted_Text_ToCloseWizardClickFinish = ReadIniMultiString("Page_BackupCompleted", "Text_ToCloseWizardClickFinish", "To close this wizard, click Finish.", path_Language)

            strL_Page_RestorePath_HeaderTitle = ReadIni("Page_RestorePath", "HeaderTitle", "Restore", path_Language)
            strL_Page_RestorePath_HeaderSubTitle = ReadIniMultiString("Page_RestorePath", "HeaderSubTitle", "You should specify the folder where your SolmeNex T.38 Console backup is stored", path_Language)
            strL_Page_RestorePath_Text_SelectBackupFolder = ReadIniMultiString("Page_RestorePath", "Text_SelectBackupFolder", "&Select a folder where your SolmeNex T.38 Console settings and data are stored:", path_Language)
            strL_Page_RestorePath_ButtonBrowse = ReadIniMultiString("Page_RestorePath", "ButtonBrowse", "Bro&wse...", path_Language)
            strL_Page_RestorePath_dlg_SelectFolder = ReadIniMultiString("Page_RestorePath", "dlg_SelectFolder", "Choose the folder where backup data is stored:", path_Language)

            strL_Page_RestorePath_Msg_Caption_SelectFolder = ReadIni("Page_RestorePath", "Msg_Caption_SelectFolder", "Enter or select folder", path_Language)
            strL_Page_RestorePath_Msg_Text_SelectFolder = ReadIniMultiString("Page_RestorePath", "Msg_Text_SelectFolder", "The specified folder is empty.", path_Language)
            strL_Page_RestorePath_Msg_Caption_InvalidFolder = ReadIni("Page_RestorePath", "Msg_Caption_InvalidFolder", "Invalid folder", path_Language)
            strL_Page_RestorePath_Msg_Text_InvalidFolder = ReadIniMultiString("Page_RestorePath", "Msg_Text_InvalidFolder", "The specified folder is invalid or does not exist.", path_Language)
            strL_Page_RestorePath_Msg_Caption_BackupNotDetected = ReadIni("Page_RestorePath", "Msg_Caption_BackupNotDetected", "Backup not detected", path_Language)
            strL_Page_RestorePath_Msg_Text_BackupNotDetected = ReadIniMultiString("Page_RestorePath", "Msg_Text_BackupNotDetected", "SolmeNex T.38 Console backup files not detected in the specified folder.", path_Language)

            strL_Page_RestoreOptions_HeaderTitle = ReadIni("Page_RestoreOptions", "HeaderTitle", "What to Restore", path_Language)
            strL_Page_RestoreOptions_HeaderSubTitle = ReadIniMultiString("Page_RestoreOptions", "HeaderSubTitle", "You can restore any combination of SolmeNex T.38 Console settings and files.", path_Language)
            strL_Page_RestoreOptions_Text_Main = ReadIniMultiString("Page_RestoreOptions", "Text_Main", "Select the options you want to use:", path_Language)
            strL_Page_RestoreOptions_Option_LicenseKey = ReadIniMultiString("Page_RestoreOptions", "Option_LicenseKey", "Restore &License key", path_Language)
            strL_Page_RestoreOptions_Option_Settings = ReadIniMultiString("Page_RestoreOptions", "Option_Settings", "Restore &Settings (SIP, H.323, CAPI 2.0, Call Routing, Fax, E-mail etc... )", path_Language)
            strL_Page_RestoreOptions_Option_IncomingMethods = ReadIniMultiString("Page_RestoreOptions", "Option_IncomingMethods", "Restore &Incoming Methods (Route through e-mail, Store in a folder, Print)", path_Language)
            strL_Page_RestoreOptions_Option_OutgoingMethods = ReadIniMultiString("Page_RestoreOptions", "Option_OutgoingMethods", "Restore &Outgoing Methods (E-mail Delivery Receipts, Store in a folder, Print)", path_Language)
            strL_Page_RestoreOptions_Option_Mail2FaxRules = ReadIniMultiString("Page_RestoreOptions", "Option_Mail2FaxRules", "Restore &Mail to Fax Customization Rules", path_Language)
            strL_Page_RestoreOptions_Option_Database = ReadIniMultiString("Page_RestoreOptions", "Option_Database", "Restore SolmeNex T.38 Console &database", path_Language)
            strL_Page_RestoreOptions_Option_SentFaxes = ReadIniMultiString("Page_RestoreOptions", "Option_SentFaxes", "Restore sent &faxes and audio messages", path_Language)
            strL_Page_RestoreOptions_Option_ReceivedFaxes = ReadIniMultiString("Page_RestoreOptions", "Option_ReceivedFaxes", "Restore &received faxes", path_Language)
            strL_Page_RestoreOptions_Text_RestoreProgress = ReadIniMultiString("Page_RestoreOptions", "Text_RestoreProgress", "Restore progress...", path_Language)

            strL_Page_RestoreOptions_Msg_Caption_SelectItem = ReadIni("Page_RestoreOptions", "Msg_Caption_SelectItem", "Select item", path_Language)
            strL_Page_RestoreOptions_Msg_Text_SelectItem = ReadIniMultiString("Page_RestoreOptions", "Msg_Text_SelectItem", "At least one item should be selected.", path_Language)

            strL_Page_RestoreCompleted_HeaderTitle = ReadIni("Page_RestoreCompleted", "HeaderTitle", "Completing the SolmeNex T.38 Console Backup or Restore Wizard", path_Language)
            strL_Page_RestoreCompleted_Text_Main = ReadIniMultiString("Page_RestoreCompleted", "Text_Main", "SolmeNex T.38 Console has been successfully restored. The following settings were used:", path_Language)
            strL_Page_RestoreCompleted_Text_RestoreFrom = ReadIniMultiString("Page_RestoreCompleted", "Text_RestoreFrom", "Restore from:", path_Language)
            strL_Page_RestoreCompleted_Text_Contents = ReadIniMultiString("Page_RestoreCompleted", "Text_Contents", "Contents:", path_Language)
            strL_Page_RestoreCompleted_Contents_LicenseKey = ReadIni("Page_RestoreCompleted", "Contents_LicenseKey", "License Key", path_Language)
            strL_Page_RestoreCompleted_Contents_Settings = ReadIni("Page_RestoreCompleted", "Contents_Settings", "Settings", path_Language)
            strL_Page_RestoreCompleted_Contents_IncomingMethods = ReadIni("Page_RestoreCompleted", "Contents_IncomingMethods", "Incoming Methods", path_Language)
            strL_Page_RestoreCompleted_Contents_OutgoingMethods = ReadIni("Page_RestoreCompleted", "Contents_OutgoingMethods", "Outgoing Methods", path_Language)
            strL_Page_RestoreCompleted_Contents_Mail2FaxRules = ReadIni("Page_RestoreCompleted", "Contents_Mail2FaxRules", "Mail to Fax Rules", path_Language)
            strL_Page_RestoreCompleted_Contents_Database = ReadIni("Page_RestoreCompleted", "Contents_Database", "Database", path_Language)
            strL_Page_RestoreCompleted_Contents_SentFaxes = ReadIni("Page_RestoreCompleted", "Contents_SentFaxes", "Sent Faxes and Audio Messages", path_Language)
            strL_Page_RestoreCompleted_Contents_ReceivedFaxes = ReadIni("Page_RestoreCompleted", "Contents_ReceivedFaxes", "Received Faxes", path_Language)
            strL_Page_RestoreCompleted_Text_ToCloseWizardClickFinish = ReadIniMultiString("Page_RestoreCompleted", "Text_ToCloseWizardClickFinish", "To close this wizard, click Finish.", path_Language)

            strL_Page_CannotContinue_HeaderTitle = ReadIni("Page_CannotContinue", "HeaderTitle", "Cannot Continue the SolmeNex T.38 Console Backup or Restore Wizard", path_Language)
            strL_Page_CannotContinue_Text_Main = ReadIniMultiString("Page_CannotContinue", "Text_Main", "SolmeNex T.38 Console is not installed or not detected on your computer.", path_Language)
            strL_Page_CannotContinue_Text_ToCloseWizardClickFinish = ReadIniMultiString("Page_CannotContinue", "Text_ToCloseWizardClickFinish", "To close this wizard, click Finish.", path_Language)

        End If

        ' The copies are made after the block above, so they hold the translated text. Any later
        ' change to a strL_ field does not reach its pointer copy.
        ptr_Caption = Marshal.StringToCoTaskMemUni(strL_Caption)
        ptr_Page_Welcome_HeaderTitle = Marshal.StringToCoTaskMemUni(strL_Page_Welcome_HeaderTitle)
        ptr_Page_BackupOrRestore_HeaderTitle = Marshal.StringToCoTaskMemUni(strL_Page_BackupOrRestore_HeaderTitle)
        ptr_Page_BackupOrRestore_HeaderSubTitle = Marshal.StringToCoTaskMemUni(strL_Page_BackupOrRestore_HeaderSubTitle)
        ptr_Page_BackupOptions_HeaderTitle = Marshal.StringToCoTaskMemUni(strL_Page_BackupOptions_HeaderTitle)
        ptr_Page_BackupOptions_HeaderSubTitle = Marshal.StringToCoTaskMemUni(strL_Page_BackupOptions_HeaderSubTitle)
        ptr_Page_BackupPathAndName_HeaderTitle = Marshal.StringToCoTaskMemUni(strL_Page_BackupPathAndName_HeaderTitle)
        ptr_Page_BackupPathAndName_HeaderSubTitle = Marshal.StringToCoTaskMemUni(strL_Page_BackupPathAndName_HeaderSubTitle)
        ptr_Page_BackupCompleted_HeaderTitle = Marshal.StringToCoTaskMemUni(strL_Page_BackupCompleted_HeaderTitle)
        ptr_Page_RestorePath_HeaderTitle = Marshal.StringToCoTaskMemUni(strL_Page_RestorePath_HeaderTitle)
        ptr_Page_RestorePath_HeaderSubTitle = Marshal.StringToCoTaskMemUni(strL_Page_RestorePath_HeaderSubTitle)
        ptr_Page_RestoreOptions_HeaderTitle = Marshal.StringToCoTaskMemUni(strL_Page_RestoreOptions_HeaderTitle)
        ptr_Page_RestoreOptions_HeaderSubTitle = Marshal.StringToCoTaskMemUni(strL_Page_RestoreOptions_HeaderSubTitle)
        ptr_Page_RestoreCompleted_HeaderTitle = Marshal.StringToCoTaskMemUni(strL_Page_RestoreCompleted_HeaderTitle)
        ptr_Page_CannotContinue_HeaderTitle = Marshal.StringToCoTaskMemUni(strL_Page_CannotContinue_HeaderTitle)

    End Sub

End Module
