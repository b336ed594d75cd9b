Partial Module ModuleWizard

    ' Page templates in JalriBex.rc. A page procedure jumps to a page by putting its template id
    ' in DWL_MSGRESULT.
    Public Const IDD_WELCOME As Integer = 101
    ''' <summary>
    ''' Wizard pages 0 to 8 use templates 101 to 109 in this order, so a page's id minus 101 is its
    ''' place in CreateMyWizard's arrays.
    ''' </summary>
    Public Const IDD_BACKUPOROPTIONS As Integer = 102
    Public Const IDD_BACKUP_MY As Integer = 103
    Public Const IDD_BACKUPPATHANDNAME As Integer = 104
    Public Const IDD_BACKUPCOMPLETED As Integer = 105
    Public Const IDD_RESTOREPATH As Integer = 106
    Public Const IDD_RESTOREOPTIONS As Integer = 107
    Public Const IDD_RESTORECOMPLETED As Integer = 108
    Public Const IDD_CANNOTCONTINUE As Integer = 109
    ''' <summary>
    ''' Before Vista, CreateMyWizard uses 110 and 111 in place of 101 and 109 for the first and last
    ''' pages.
    ''' </summary>
    Public Const IDD_WELCOMEnoVista As Integer = 110
    Public Const IDD_CANNOTCONTINUENoVista As Integer = 111

    ' Control ids, as in JalriBex.rc. The progress bars are 1028 (page 3) and 1078 (page 6).
    Public Const Page_Welcome_HeaderTitle As Integer = 1001
    Public Const Page_Welcome_HeaderSubTitle As Integer = 1002
    Public Const Page_Welcome_Text_Main As Integer = 1003

    Public Const Page_BackupOrRestore_Text_Main As Integer = 1011
    Public Const Page_BackupOrRestore_Option_Backup As Integer = 1012
    Public Const Page_BackupOrRestore_Option_Restore As Integer = 1013

    Public Const Page_BackupPathAndName_Text_SelectBackupType As Integer = 1020
    Public Const Page_BackupPathAndName_BackupType_Folder As Integer = 1021
    Public Const Page_BackupPathAndName_Text_ChoosePlace As Integer = 1022
    Public Const Page_BackupPathAndName_Path_WorkingFolder As Integer = 1023
    Public Const Page_BackupPathAndName_ButtonBrowse As Integer = 1024
    Public Const Page_BackupPathAndName_Text_TypeFolderName As Integer = 1025
    Public Const Page_BackupPathAndName_Path_FolderName As Integer = 1026
    Public Const Page_BackupPathAndName_Text_BackupProgress As Integer = 1027

    Public Const Page_BackupOptions_Text_Main As Integer = 1040
    Public Const Page_BackupOptions_Option_All As Integer = 1041
    Public Const Page_BackupOptions_Option_All_Text As Integer = 1042
    Public Const Page_BackupOptions_Option_Choose As Integer = 1043
    ''' <summary>
    ''' The backup choices are one license key, settings, methods, rules, database and faxes set of
    ''' seven boxes; restore has the same set but splits faxes in two.
    ''' </summary>
    Public Const Page_BackupOptions_Option_Choose_LicenseKey As Integer = 1044
    Public Const Page_BackupOptions_Option_Choose_Settings As Integer = 1045
    Public Const Page_BackupOptions_Option_Choose_IncomingMethods As Integer = 1046
    Public Const Page_BackupOptions_Option_Choose_OutgoingMethods As Integer = 1047
    Public Const Page_BackupOptions_Option_Choose_Mail2FaxRules As Integer = 1048
    Public Const Page_BackupOptions_Option_Choose_Database As Integer = 1049
    Public Const Page_BackupOptions_Option_Choose_SentAndReceivedFaxes As Integer = 1050

    Public Const Page_BackupCompleted_HeaderTitle As Integer = 1051
    Public Const Page_BackupCompleted_Text_Main As Integer = 1052
    Public Const Page_BackupCompleted_Text_Location As Integer = 1053
    Public Const Page_BackupCompleted_Path_Location As Integer = 1054
    Public Const Page_BackupCompleted_Text_Folder As Integer = 1055
    Public Const Page_BackupCompleted_Path_Folder As Integer = 1056
    Public Const Page_BackupCompleted_Text_Contents As Integer = 1057
    Public Const Page_BackupCompleted_Contents As Integer = 1058
    Public Const Page_BackupCompleted_Text_ToSeeBackupFiles As Integer = 1059
    Public Const Page_BackupCompleted_Option_ShowBackupFiles As Integer = 1060
    Public Const Page_BackupCompleted_Text_ToCloseWizardClickFinish As Integer = 1061

    Public Const Page_RestorePath_Text_SelectBackupFolder As Integer = 1062
    Public Const Page_RestorePath_Path_BackupFolder As Integer = 1063
    Public Const Page_RestorePath_ButtonBrowse As Integer = 1064

    Public Const Page_RestoreOptions_Text_Main As Integer = 1070
    Public Const Page_RestoreOptions_Option_LicenseKey As Integer = 1071
    Public Const Page_RestoreOptions_Option_Settings As Integer = 1072
    Public Const Page_RestoreOptions_Option_IncomingMethods As Integer = 1073
    Public Const Page_RestoreOptions_Option_OutgoingMethods As Integer = 1074
    Public Const Page_RestoreOptions_Option_Mail2FaxRules As Integer = 1075
    Public Const Page_RestoreOptions_Option_Database As Integer = 1076
    Public Const Page_RestoreOptions_Option_SentFaxes As Integer = 1077
    ''' <summary>
    ''' 1078 is skipped here because it is page 6's progress bar.
    ''' </summary>
    Public Const Page_RestoreOptions_Option_ReceivedFaxes As Integer = 1079
    Public Const Page_RestoreOptions_Text_RestoreProgress As Integer = 1080

    Public Const Page_RestoreCompleted_HeaderTitle As Integer = 1081
    Public Const Page_RestoreCompleted_Text_Main As Integer = 1082
    Public Const Page_RestoreCompleted_Text_RestoreFrom As Integer = 1083
    Public Const Page_RestoreCompleted_Path_RestoreFrom As Integer = 1084
    Public Const Page_RestoreCompleted_Text_Contents As Integer = 1085
    Public Const Page_RestoreCompleted_Contents As Integer = 1086
    Public Const Page_RestoreCompleted_Text_ToCloseWizardClickFinish As Integer = 1087

    Public Const Page_CannotContinue_HeaderTitle As Integer = 1091
    Public Const Page_CannotContinue_Text_Main As Integer = 1092
    Public Const Page_CannotContinue_Path_FoundSolmeNexVersion As Integer = 1093
    Public Const Page_CannotContinue_Text_ToCloseWizardClickFinish As Integer = 1094

    ''' <summary>
    ''' Builds the nine pages, DlgProc0 to DlgProc8 in that order, and shows the wizard until it
    ''' is closed. Before Vista the welcome, completion and cannot-continue pages draw their own
    ''' title, so they hide the sheet's header.
    ''' </summary>
    Sub CreateMyWizard()

        ' Module fields keep the delegates referenced after CreatePropertySheetPage has turned
        ' them into native function pointers. A delegate held by nothing could be collected while
        ' the sheet still calls it.
        DlgProc0 = AddressOf IntPage0DlgProc
        DlgProc1 = AddressOf IntPage1DlgProc
        DlgProc2 = AddressOf IntPage2DlgProc
        DlgProc3 = AddressOf IntPage3DlgProc
        DlgProc4 = AddressOf IntPage4DlgProc
        DlgProc5 = AddressOf IntPage5DlgProc
        DlgProc6 = AddressOf IntPage6DlgProc
        DlgProc7 = AddressOf IntPage7DlgProc
        DlgProc8 = AddressOf IntPage8DlgProc

        ' The four arrays are read with the same index, so entry i of each must describe page i.
        ' Reordering one without the others mixes procedures, templates and headers.
        Dim procs() As m_CommonDialog.DialogProc = {DlgProc0, DlgProc1, DlgProc2, DlgProc3, DlgProc4, DlgProc5, DlgProc6, DlgProc7, DlgProc8}
        Dim templates() As Integer = {If(sys_WinVista, IDD_WELCOME, IDD_WELCOMEnoVista), IDD_BACKUPOROPTIONS, IDD_BACKUP_MY, IDD_BACKUPPATHANDNAME, IDD_BACKUPCOMPLETED, IDD_RESTOREPATH, IDD_RESTOREOPTIONS, IDD_RESTORECOMPLETED, If(sys_WinVista, IDD_CANNOTCONTINUE, IDD_CANNOTCONTINUENoVista)}
        Dim titles() As IntPtr = {ptr_Page_Welcome_HeaderTitle, ptr_Page_BackupOrRestore_HeaderTitle, ptr_Page_BackupOptions_HeaderTitle, ptr_Page_BackupPathAndName_HeaderTitle, ptr_Page_BackupCompleted_HeaderTitle, ptr_Page_RestorePath_HeaderTitle, ptr_Page_RestoreOptions_HeaderTitle, ptr_Page_RestoreCompleted_HeaderTitle, ptr_Page_CannotContinue_HeaderTitle}
        ' IntPtr.Zero marks pages 0, 4, 7 and 8 (welcome, both completion pages, cannot continue).
        ' Before Vista, these zeros also pick the pages that hide the header.
        Dim subTitles() As IntPtr = {IntPtr.Zero, ptr_Page_BackupOrRestore_HeaderSubTitle, ptr_Page_BackupOptions_HeaderSubTitle, ptr_Page_BackupPathAndName_HeaderSubTitle, IntPtr.Zero, ptr_Page_RestorePath_HeaderSubTitle, ptr_Page_RestoreOptions_HeaderSubTitle, IntPtr.Zero, IntPtr.Zero}

        Dim psp As m_PropertySheet.PROPSHEETPAGE
        Dim i As Integer

        For i = 0 To 8
            psp = New m_PropertySheet.PROPSHEETPAGE
            ' The template is named by number, with the id carried in the pointer value itself as
            ' Win32 allows for resources.
            psp.pszTemplate = New IntPtr(templates(i))
            psp.pfnDlgProc = procs(i)
            ' Example before Vista: i = 4 has no subtitle, so it gets PSP_HIDEHEADER and its title
            ' pointer is never used, while i = 1 gets both title and subtitle. On Vista, i = 0
            ' takes the Else branch and gets PSP_USEHEADERTITLE with no subtitle flag.
            If sys_WinVista = False And subTitles(i) = IntPtr.Zero Then
                psp.dwFlags = PSP_HIDEHEADER
            Else
                psp.dwFlags = PSP_USEHEADERTITLE
                psp.pszHeaderTitle = titles(i)
                If subTitles(i) <> IntPtr.Zero Then
                    psp.dwFlags = psp.dwFlags Or PSP_USEHEADERSUBTITLE
                    psp.pszHeaderSubTitle = subTitles(i)
                End If
            End If
            ' ahpsp must hold at least nine handles; the header passes this same array to
            ' PropertySheet.
            ahpsp(i) = CreatePropertySheetPage(psp)
        Next

        Dim psh As New m_PropertySheet.PROPSHEETHEADER
        ' PSH_HEADER turns on the Wizard97 header band that the per-page titles fill.
        ' PSH_USECALLBACK makes the sheet call PropSheetProcMy, which is set below.
        psh.dwFlags = PSH_WIZARD97 Or PSH_HEADER Or PSH_USECALLBACK
        psh.pszCaption = ptr_Caption
        ' This count must match the handles filled by the loop over 0 to 8. Start page 0 is the
        ' welcome template chosen above.
        psh.nPages = 9
        psh.nStartPage = 0
        psh.phpage = ahpsp
        psh.pfnCallback = AddressOf PropSheetProcMy

        ' All page procedures run from inside this call.
        PropertySheet(psh)

    End Sub

    ''' <summary>
    ''' Closes the console parts FindMyWindow finds (1 control panel, 2 console, 3 send-fax
    ''' wizard, 4 send-audio wizard), so none holds a file or key the backup or restore touches.
    ''' </summary>
    Sub UnloadSolmeNexComponents()

        Dim hWnd As IntPtr

        ' The ids follow FindMyWindow's numbering, and the windows are closed in that order. An id
        ' whose window is not found gives IntPtr.Zero and is skipped.
        For window_id As Integer = 1 To 4
            hWnd = ModuleFindWindow.FindMyWindow(window_id)
            If hWnd <> IntPtr.Zero Then
                ' SendMessage returns only after the window has handled WM_CLOSE, so each window
                ' has had its close request processed before the next one is looked up.
                SendMessage(hWnd, WM_CLOSE, 0, 0)
            End If
        Next

    End Sub

End Module
