Namespace FVAPI_APP
    Public Module m_Window
        Public Const WM_DESTROY As Integer = &H2
        Public Const WM_SETTEXT As Integer = &HC
        Public Const WM_GETTEXT As Integer = &HD
        Public Const WM_GETTEXTLENGTH As Integer = &HE
        Public Const WM_CLOSE As Integer = &H10
        Public Const WM_SETFONT As Integer = &H30
        Public Const WM_NOTIFY As Integer = &H4E
        Public Const WM_INITDIALOG As Integer = &H110
        Public Const WM_COMMAND As Integer = &H111
        Public Const BM_GETCHECK As Integer = &HF0
        Public Const BM_SETCHECK As Integer = &HF1
        Public Const BST_CHECKED As Integer = 1
        Public Const BN_CLICKED As Integer = 0
        Public Const CB_ADDSTRING As Integer = &H143
        Public Const DWL_MSGRESULT As Integer = 0
        Public Const GWL_STYLE As Integer = -16
        Public Const WS_SYSMENU As Integer = &H80000

        <StructLayout(LayoutKind.Sequential)>
        Public Structure NMHDR
            Public hwndFrom As IntPtr
            Public idFrom As IntPtr
            Public code As Integer
        End Structure

        Public Delegate Function EnumWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As Integer) As Boolean

        Public Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
            Throw New NotImplementedException()
        End Function
        Public Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As Integer) As Integer
            Throw New NotImplementedException()
        End Function
        Public Function SendMessage_String(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByRef lParam As String) As Integer
            Throw New NotImplementedException()
        End Function
        Public Function GetDlgItem(ByVal hDlg As IntPtr, ByVal nIDDlgItem As Integer) As IntPtr
            Throw New NotImplementedException()
        End Function
        Public Function GetParent(ByVal hWnd As IntPtr) As IntPtr
            Throw New NotImplementedException()
        End Function
        Public Function EnableWindow(ByVal hWnd As IntPtr, ByVal bEnable As Boolean) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function IsWindowEnabled(ByVal hWnd As IntPtr) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function SetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
            Throw New NotImplementedException()
        End Function
        Public Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
            Throw New NotImplementedException()
        End Function
        Public Function DeleteObject(ByVal hObject As IntPtr) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function SetProrressRange(ByVal hWnd As IntPtr, ByVal Minimum As Integer, ByVal Maximum As Integer) As Integer
            Throw New NotImplementedException()
        End Function
        Public Function CreateTheButton(ByVal hWndParent As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal dwStyle As Integer, ByVal Text As String) As IntPtr
            Throw New NotImplementedException()
        End Function
        Public Function IsIconic(ByVal hWnd As IntPtr) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function EnumWindows(ByVal lpEnumFunc As EnumWindowsProc, ByVal lParam As Integer) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function GetWindowText(ByVal hWnd As IntPtr, ByRef lpString As String, ByVal nMaxCount As Integer) As Integer
            Throw New NotImplementedException()
        End Function
        Public Function FindWindowEx(ByVal hWndParent As IntPtr, ByVal hWndChildAfter As IntPtr, ByVal lpszClass As String, ByVal lpszWindow As String) As IntPtr
            Throw New NotImplementedException()
        End Function
        Public Function LOWORD(ByVal Value As IntPtr) As Integer
            Return CInt(Value.ToInt64() And &HFFFF)
        End Function
        Public Function HIWORD(ByVal Value As IntPtr) As Integer
            Return CInt((Value.ToInt64() >> 16) And &HFFFF)
        End Function
    End Module
End Namespace
