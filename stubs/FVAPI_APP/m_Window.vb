' Stand-in for the maker's FVAPI_APP library, window part: the Win32 window calls the wizard
' makes, done over Windows Forms (which Mono runs). A window handle is a control's Handle. Windows
' of other processes are reached on the X display: Mono gives each control an X window named with
' its text, so EnumWindows, GetWindowText and FindWindowEx by title see every process's windows.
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
        Public Const CB_SELECTSTRING As Integer = &H14D
        Public Const PBM_SETPOS As Integer = &H402
        Public Const PBM_GETPOS As Integer = &H408
        Public Const PSM_SETWIZBUTTONS As Integer = &H470
        Public Const PSM_PRESSBUTTON As Integer = &H471
        Public Const PSM_ENABLEWIZBUTTONS As Integer = &H48B

        Friend Const WS_VISIBLE As Integer = &H10000000

        <StructLayout(LayoutKind.Sequential)>
        Public Structure NMHDR
            Public hwndFrom As IntPtr
            Public idFrom As IntPtr
            Public code As Integer
        End Structure

        Public Delegate Function EnumWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As Integer) As Boolean

        ''' <summary>
        ''' What Win32 keeps with a window and Windows Forms does not: the control id, the window
        ''' class it was made as, its style, and for a dialog its procedure and DWL_MSGRESULT.
        ''' </summary>
        Friend Class WindowData
            Public Id As Integer
            Public ClassName As String = ""
            Public Style As Integer
            Public DlgProc As m_CommonDialog.DialogProc
            Public MsgResult As Integer
        End Class

        Friend ReadOnly Windows As New Dictionary(Of Control, WindowData)

        Friend Function DataOf(ByVal ctl As Control) As WindowData
            If Not Windows.ContainsKey(ctl) Then Windows(ctl) = New WindowData
            Return Windows(ctl)
        End Function

        ''' <summary>
        ''' The control behind a handle of this process: its own handle, or the X window Mono
        ''' wraps around it (the one EnumWindows reports).
        ''' </summary>
        Friend Function ControlOf(ByVal hWnd As IntPtr) As Control
            If hWnd = IntPtr.Zero Then Return Nothing
            Dim ctl As Control = Control.FromHandle(hWnd)
            If ctl Is Nothing Then
                For Each child As IntPtr In X11.Children(hWnd)
                    ctl = Control.FromHandle(child)
                    If ctl IsNot Nothing Then Exit For
                Next
            End If
            Return ctl
        End Function

        Public Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As Integer) As Integer
            Return SendMessage(hWnd, Msg, wParam.ToInt32(), lParam)
        End Function

        Public Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
            Dim ctl As Control = ControlOf(hWnd)
            If ctl Is Nothing Then
                ' Another process's window: only closing it can be asked over X.
                If Msg = WM_CLOSE Then X11.CloseWindow(hWnd)
                Return 0
            End If

            Select Case Msg
                Case WM_GETTEXTLENGTH
                    Return Len(ctl.Text)
                Case WM_SETFONT
                    ' Mono cannot turn an HFONT back into a Font; the control keeps its own.
                    Return 0
                Case WM_CLOSE
                    Dim form As Form = ctl.FindForm()
                    If form IsNot Nothing Then form.Close()
                    Return 0
                Case BM_SETCHECK
                    If TypeOf ctl Is CheckBox Then CType(ctl, CheckBox).Checked = (wParam = BST_CHECKED)
                    If TypeOf ctl Is RadioButton Then CType(ctl, RadioButton).Checked = (wParam = BST_CHECKED)
                    Return 0
                Case BM_GETCHECK
                    If TypeOf ctl Is CheckBox AndAlso CType(ctl, CheckBox).Checked Then Return BST_CHECKED
                    If TypeOf ctl Is RadioButton AndAlso CType(ctl, RadioButton).Checked Then Return BST_CHECKED
                    Return 0
                Case PBM_SETPOS
                    Dim bar As ProgressBar = CType(ctl, ProgressBar)
                    Dim previous As Integer = bar.Value
                    bar.Value = Math.Max(bar.Minimum, Math.Min(bar.Maximum, wParam))
                    ' The copy runs on this thread, so the bar is drawn now, as Windows does.
                    bar.Refresh()
                    Return previous
                Case PBM_GETPOS
                    Return CType(ctl, ProgressBar).Value
                Case PSM_SETWIZBUTTONS
                    CType(ctl, WizardSheet).SetWizButtons(lParam)
                    Return 0
                Case PSM_ENABLEWIZBUTTONS
                    CType(ctl, WizardSheet).EnableWizButtons(wParam, lParam)
                    Return 0
                Case PSM_PRESSBUTTON
                    ' Posted, as Windows does: the press happens after the caller returns.
                    Dim sheet As WizardSheet = CType(ctl, WizardSheet)
                    sheet.BeginInvoke(New Action(Of Integer)(AddressOf sheet.PressButton), wParam)
                    Return 1
            End Select
            Return 0
        End Function

        Public Function SendMessage_String(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByRef lParam As String) As Integer
            Dim ctl As Control = ControlOf(hWnd)
            If ctl Is Nothing Then Return 0

            Select Case Msg
                Case WM_SETTEXT
                    ctl.Text = If(lParam, "")
                    Return 1
                Case WM_GETTEXT
                    ' wParam is the buffer size, the terminating null included.
                    lParam = Left(ctl.Text, Math.Max(0, wParam - 1))
                    Return Len(lParam)
                Case CB_ADDSTRING
                    Return CType(ctl, ComboBox).Items.Add(lParam)
                Case CB_SELECTSTRING
                    ' The first item, after index wParam (-1: from the top), that starts with the text.
                    Dim combo As ComboBox = CType(ctl, ComboBox)
                    For i As Integer = wParam + 1 To combo.Items.Count - 1
                        If CStr(combo.Items(i)).StartsWith(If(lParam, ""), StringComparison.OrdinalIgnoreCase) Then
                            combo.SelectedIndex = i
                            Return i
                        End If
                    Next
                    Return -1
            End Select
            Return SendMessage(hWnd, Msg, wParam, 0)
        End Function

        Public Function GetDlgItem(ByVal hDlg As IntPtr, ByVal nIDDlgItem As Integer) As IntPtr
            Dim dlg As Control = ControlOf(hDlg)
            If dlg Is Nothing Then Return IntPtr.Zero
            For Each child As Control In dlg.Controls
                If Windows.ContainsKey(child) AndAlso Windows(child).Id = nIDDlgItem Then Return child.Handle
            Next
            Return IntPtr.Zero
        End Function

        Public Function GetParent(ByVal hWnd As IntPtr) As IntPtr
            Dim ctl As Control = ControlOf(hWnd)
            If ctl Is Nothing OrElse ctl.Parent Is Nothing Then Return IntPtr.Zero
            Return ctl.Parent.Handle
        End Function

        ''' <summary>
        ''' Returns True when the window was disabled before, as Windows does.
        ''' </summary>
        Public Function EnableWindow(ByVal hWnd As IntPtr, ByVal bEnable As Boolean) As Boolean
            Dim ctl As Control = ControlOf(hWnd)
            If ctl Is Nothing Then Return False
            Dim wasDisabled As Boolean = Not ctl.Enabled
            ctl.Enabled = bEnable
            Return wasDisabled
        End Function

        Public Function IsWindowEnabled(ByVal hWnd As IntPtr) As Boolean
            Dim ctl As Control = ControlOf(hWnd)
            Return ctl IsNot Nothing AndAlso ctl.Enabled
        End Function

        ''' <summary>
        ''' DWL_MSGRESULT is a dialog's answer to a notification; GWL_STYLE the window style,
        ''' where clearing WS_SYSMENU takes the form's window menu and close box away.
        ''' </summary>
        Public Function SetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
            Dim ctl As Control = ControlOf(hWnd)
            If ctl Is Nothing Then Return 0
            Dim data As WindowData = DataOf(ctl)
            Dim previous As Integer
            Select Case nIndex
                Case DWL_MSGRESULT
                    previous = data.MsgResult
                    data.MsgResult = dwNewLong
                Case GWL_STYLE
                    previous = data.Style
                    data.Style = dwNewLong
                    If TypeOf ctl Is Form Then CType(ctl, Form).ControlBox = ((dwNewLong And WS_SYSMENU) <> 0)
            End Select
            Return previous
        End Function

        Public Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
            Dim ctl As Control = ControlOf(hWnd)
            If ctl Is Nothing Then Return 0
            Select Case nIndex
                Case DWL_MSGRESULT
                    Return DataOf(ctl).MsgResult
                Case GWL_STYLE
                    Return DataOf(ctl).Style
            End Select
            Return 0
        End Function

        ''' <summary>
        ''' Mono keeps no GDI objects: a font handle goes with its Font. Only a null handle fails.
        ''' </summary>
        Public Function DeleteObject(ByVal hObject As IntPtr) As Boolean
            Return hObject <> IntPtr.Zero
        End Function

        Public Function SetProrressRange(ByVal hWnd As IntPtr, ByVal Minimum As Integer, ByVal Maximum As Integer) As Integer
            Dim bar As ProgressBar = TryCast(ControlOf(hWnd), ProgressBar)
            If bar Is Nothing Then Return 0
            bar.Minimum = Minimum
            bar.Maximum = Math.Max(Minimum, Maximum)
            bar.Value = Minimum
            Return 1
        End Function

        ''' <summary>
        ''' Creates a push button on the parent; it shows only when the style holds WS_VISIBLE.
        ''' </summary>
        Public Function CreateTheButton(ByVal hWndParent As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal dwStyle As Integer, ByVal Text As String) As IntPtr
            Dim parent As Control = ControlOf(hWndParent)
            If parent Is Nothing Then Return IntPtr.Zero
            Dim button As New Button
            button.Text = Text
            button.Bounds = New Drawing.Rectangle(x, y, nWidth, nHeight)
            button.Visible = ((dwStyle And WS_VISIBLE) <> 0)
            DataOf(button).ClassName = "Button"
            DataOf(button).Style = dwStyle
            parent.Controls.Add(button)
            Return button.Handle
        End Function

        Public Function IsIconic(ByVal hWnd As IntPtr) As Boolean
            Dim form As Form = TryCast(ControlOf(hWnd), Form)
            If form IsNot Nothing Then Return form.WindowState = FormWindowState.Minimized
            Return X11.IsIconic(hWnd)
        End Function

        ''' <summary>
        ''' 0 hides the window; any other command shows it, 9 (SW_RESTORE) out of the minimized state.
        ''' </summary>
        Public Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
            Dim ctl As Control = ControlOf(hWnd)
            If ctl Is Nothing Then Return X11.ShowWindow(hWnd, nCmdShow <> 0)
            Dim wasVisible As Boolean = ctl.Visible
            ctl.Visible = (nCmdShow <> 0)
            If nCmdShow = 9 AndAlso TypeOf ctl Is Form Then CType(ctl, Form).WindowState = FormWindowState.Normal
            Return wasVisible
        End Function

        Public Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
            Dim form As Form = TryCast(ControlOf(hWnd), Form)
            If form IsNot Nothing Then
                form.Activate()
                Return True
            End If
            Return X11.Activate(hWnd)
        End Function

        ''' <summary>
        ''' Hands every top-level window on the display, of any process, to the callback until it
        ''' returns False.
        ''' </summary>
        Public Function EnumWindows(ByVal lpEnumFunc As EnumWindowsProc, ByVal lParam As Integer) As Boolean
            For Each hWnd As IntPtr In X11.Children(IntPtr.Zero)
                If Not lpEnumFunc(hWnd, lParam) Then Exit For
            Next
            Return True
        End Function

        Public Function GetWindowText(ByVal hWnd As IntPtr, ByRef lpString As String, ByVal nMaxCount As Integer) As Integer
            Dim ctl As Control = Control.FromHandle(hWnd)
            Dim text As String = If(ctl IsNot Nothing, ctl.Text, X11.Name(hWnd))
            lpString = Left(text, Math.Max(0, nMaxCount - 1))
            Return Len(lpString)
        End Function

        ''' <summary>
        ''' The first child after hWndChildAfter with that class and title (Nothing matches any).
        ''' Among this process's controls the class is the one the control was made as; a window of
        ''' another process is found by its title anywhere below the parent's X window.
        ''' </summary>
        Public Function FindWindowEx(ByVal hWndParent As IntPtr, ByVal hWndChildAfter As IntPtr, ByVal lpszClass As String, ByVal lpszWindow As String) As IntPtr
            Dim parent As Control = ControlOf(hWndParent)
            If parent IsNot Nothing Then
                Dim passed As Boolean = (hWndChildAfter = IntPtr.Zero)
                For Each child As Control In parent.Controls
                    If passed Then
                        Dim classMatches As Boolean = lpszClass Is Nothing OrElse (Windows.ContainsKey(child) AndAlso String.Equals(Windows(child).ClassName, lpszClass, StringComparison.OrdinalIgnoreCase))
                        If classMatches AndAlso (lpszWindow Is Nothing OrElse child.Text = lpszWindow) Then Return child.Handle
                    ElseIf child.Handle = hWndChildAfter Then
                        passed = True
                    End If
                Next
                Return IntPtr.Zero
            End If
            If lpszWindow Is Nothing Then Return IntPtr.Zero
            Return X11.FindByName(hWndParent, lpszWindow)
        End Function

        Public Function LOWORD(ByVal Value As IntPtr) As Integer
            Return CInt(Value.ToInt64() And &HFFFF)
        End Function

        Public Function HIWORD(ByVal Value As IntPtr) As Integer
            Return CInt((Value.ToInt64() >> 16) And &HFFFF)
        End Function

    End Module
End Namespace
