Namespace FVAPI_APP
    Public Module m_PropertySheet
        Public Const PSN_SETACTIVE As Integer = -200
        Public Const PSN_WIZBACK As Integer = -206
        Public Const PSN_WIZNEXT As Integer = -207
        Public Const PSN_WIZFINISH As Integer = -208
        Public Const PSCB_INITIALIZED As Integer = 1
        Public Const PSCB_PRECREATE As Integer = 2
        Public Const PSP_HIDEHEADER As Integer = &H800
        Public Const PSP_USEHEADERTITLE As Integer = &H1000
        Public Const PSP_USEHEADERSUBTITLE As Integer = &H2000
        Public Const PSH_USECALLBACK As Integer = &H100
        Public Const PSH_WIZARD97 As Integer = &H1000000
        Public Const PSH_HEADER As Integer = &H80000

        Public Delegate Function PropSheetProc(ByVal hwndDlg As IntPtr, ByVal uMsg As Integer, ByVal lParam As IntPtr) As Integer

        Public Structure PROPSHEETPAGE
            Public dwFlags As Integer
            Public pszTemplate As IntPtr
            Public pfnDlgProc As m_CommonDialog.DialogProc
            Public pszHeaderTitle As IntPtr
            Public pszHeaderSubTitle As IntPtr
        End Structure

        Public Structure PROPSHEETHEADER
            Public dwFlags As Integer
            Public hwndParent As IntPtr
            Public pszCaption As IntPtr
            Public nPages As Integer
            Public nStartPage As Integer
            Public phpage As IntPtr()
            Public pfnCallback As PropSheetProc
        End Structure

        Public Function CreatePropertySheetPage(ByRef psp As PROPSHEETPAGE) As IntPtr
            Throw New NotImplementedException()
        End Function

        Public Function PropertySheet(ByRef psh As PROPSHEETHEADER) As Integer
            Throw New NotImplementedException()
        End Function
        <StructLayout(LayoutKind.Sequential, Pack:=2)>
        Public Structure DLGTEMPLATE
            Public style As Integer
            Public dwExtendedStyle As Integer
            Public cdit As Short
            Public x As Short
            Public y As Short
            Public cx As Short
            Public cy As Short
        End Structure
    End Module
End Namespace
