' Stand-in for the maker's FVAPI_APP library, property sheet part: the comctl32 wizard, done as a
' Windows Forms form. Each page is built from its DIALOGEX template in the resource script (.rc)
' embedded in the program that owns the page's dialog procedure, and gets the messages Windows
' sends a wizard page.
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

        Private ReadOnly CreatedPages As New Dictionary(Of IntPtr, PROPSHEETPAGE)

        Public Function CreatePropertySheetPage(ByRef psp As PROPSHEETPAGE) As IntPtr
            Dim hPage As New IntPtr(&H7000 + CreatedPages.Count + 1)
            CreatedPages(hPage) = psp
            Return hPage
        End Function

        ''' <summary>
        ''' Shows the wizard until it is finished (returns 1) or cancelled (returns 0). The sheet
        ''' callback gets PSCB_PRECREATE with the sheet's template, which it may change, and
        ''' PSCB_INITIALIZED once the sheet window exists.
        ''' </summary>
        Public Function PropertySheet(ByRef psh As PROPSHEETHEADER) As Integer
            Dim pages As New List(Of PROPSHEETPAGE)
            For i As Integer = 0 To psh.nPages - 1
                pages.Add(CreatedPages(psh.phpage(i)))
            Next

            Dim callback As PropSheetProc = Nothing
            If (psh.dwFlags And PSH_USECALLBACK) <> 0 Then callback = psh.pfnCallback

            ' WS_POPUP, WS_CAPTION, WS_SYSMENU, DS_MODALFRAME
            Dim template As New DLGTEMPLATE
            template.style = &H80000000 Or &HC00000 Or WS_SYSMENU Or &H80
            If callback IsNot Nothing Then
                Dim ptr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(template))
                Try
                    Marshal.StructureToPtr(template, ptr, False)
                    callback(IntPtr.Zero, PSCB_PRECREATE, ptr)
                    template = CType(Marshal.PtrToStructure(ptr, GetType(DLGTEMPLATE)), DLGTEMPLATE)
                Finally
                    Marshal.FreeHGlobal(ptr)
                End Try
            End If

            Dim finished As Boolean
            Using sheet As New WizardSheet(Marshal.PtrToStringUni(psh.pszCaption), pages, psh.nStartPage, template.style, callback)
                sheet.ShowDialog()
                finished = sheet.Finished
            End Using
            ' Mono sends the window's destruction to the display with its next events; it is gone
            ' when this returns, as on Windows.
            Application.DoEvents()
            Return If(finished, 1, 0)
        End Function

    End Module
End Namespace
