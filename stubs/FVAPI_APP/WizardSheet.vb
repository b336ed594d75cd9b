' Stand-in for the maker's FVAPI_APP library, property sheet part: the wizard window. A header
' with the page's title and subtitle, the page, and Back / Next / Finish / Cancel. Pages are made
' on first use from their templates and get WM_INITDIALOG, WM_NOTIFY (PSN_SETACTIVE, PSN_WIZNEXT,
' PSN_WIZBACK, PSN_WIZFINISH), WM_COMMAND with BN_CLICKED, and WM_DESTROY when the wizard closes.
Namespace FVAPI_APP
    ''' <summary>
    ''' Sizes one Windows Forms dialog to the largest interior page, builds each page's panel on
    ''' first display and drives the page's dialog procedure with wizard messages; some messages and
    ''' answers a Windows wizard uses are left out, as noted at those steps.
    ''' </summary>
    Friend Class WizardSheet
        Inherits Form

        Private Const ID_BACK As Integer = &H3023
        Private Const ID_NEXT As Integer = &H3024
        Private Const ID_FINISH As Integer = &H3025
        Private Const ID_CANCEL As Integer = 2
        Private Const HEADER_HEIGHT As Integer = 64
        Private Const BUTTON_BAR As Integer = 48

        Private ReadOnly pages As List(Of PROPSHEETPAGE)
        Private ReadOnly panels() As Panel
        Private ReadOnly startPage As Integer
        Private ReadOnly callback As PropSheetProc
        Private ReadOnly header As New Panel
        Private ReadOnly headerTitle As New Label
        Private ReadOnly headerSubTitle As New Label
        Private ReadOnly buttonBack As New Button
        Private ReadOnly buttonNext As New Button
        Private ReadOnly buttonFinish As New Button
        Private ReadOnly buttonCancel As New Button
        Private pageArea As Drawing.Size
        Private current As Integer = -1

        Public Finished As Boolean

        Public Sub New(ByVal caption As String, ByVal pages As List(Of PROPSHEETPAGE), ByVal startPage As Integer, ByVal style As Integer, ByVal callback As PropSheetProc)
            Me.pages = pages
            Me.panels = New Panel(pages.Count - 1) {}
            Me.startPage = startPage
            Me.callback = callback
            DataOf(Me).Style = style
            DataOf(Me).ClassName = "#32770"

            Text = caption
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ControlBox = ((style And WS_SYSMENU) <> 0)
            StartPosition = FormStartPosition.CenterScreen

            ' The page area fits the largest interior page.
            For Each psp As PROPSHEETPAGE In pages
                If (psp.dwFlags And PSP_HIDEHEADER) = 0 Then
                    Dim size As Drawing.Size = DialogTemplate.Find(psp).PixelSize
                    pageArea = New Drawing.Size(Math.Max(pageArea.Width, size.Width), Math.Max(pageArea.Height, size.Height))
                End If
            Next
            ClientSize = New Drawing.Size(pageArea.Width + 40, HEADER_HEIGHT + pageArea.Height + 16 + BUTTON_BAR)

            header.Bounds = New Drawing.Rectangle(0, 0, ClientSize.Width, HEADER_HEIGHT)
            header.BackColor = Drawing.Color.White
            headerTitle.Bounds = New Drawing.Rectangle(16, 8, ClientSize.Width - 32, 20)
            headerTitle.Font = New Drawing.Font(Font, Drawing.FontStyle.Bold)
            headerSubTitle.Bounds = New Drawing.Rectangle(32, 28, ClientSize.Width - 48, HEADER_HEIGHT - 30)
            header.Controls.Add(headerTitle)
            header.Controls.Add(headerSubTitle)
            Controls.Add(header)

            Dim line As New Label
            line.BorderStyle = BorderStyle.Fixed3D
            line.Bounds = New Drawing.Rectangle(0, ClientSize.Height - BUTTON_BAR, ClientSize.Width, 2)
            Controls.Add(line)

            Dim y As Integer = ClientSize.Height - BUTTON_BAR + 12
            AddButton(buttonBack, "< &Back", ID_BACK, ClientSize.Width - 330, y, Sub() PressButton(0))
            AddButton(buttonNext, "&Next >", ID_NEXT, ClientSize.Width - 248, y, Sub() PressButton(1))
            AddButton(buttonFinish, "Finish", ID_FINISH, ClientSize.Width - 248, y, Sub() PressButton(2))
            AddButton(buttonCancel, "Cancel", ID_CANCEL, ClientSize.Width - 156, y, Sub() PressButton(5))
            buttonFinish.Visible = False
        End Sub

        Private Sub AddButton(ByVal button As Button, ByVal caption As String, ByVal id As Integer, ByVal x As Integer, ByVal y As Integer, ByVal action As Action)
            button.Text = caption
            button.Bounds = New Drawing.Rectangle(x, y, 80, 26)
            DataOf(button).Id = id
            DataOf(button).ClassName = "Button"
            AddHandler button.Click, Sub() action()
            Controls.Add(button)
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            If callback IsNot Nothing Then callback(Handle, PSCB_INITIALIZED, IntPtr.Zero)
            ShowPage(startPage)
        End Sub

        Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
            For Each panel As Panel In panels
                If panel IsNot Nothing Then DataOf(panel).DlgProc(panel.Handle, WM_DESTROY, IntPtr.Zero, IntPtr.Zero)
            Next
            MyBase.OnFormClosed(e)
        End Sub

        ''' <summary>
        ''' PSM_SETWIZBUTTONS: 1 Back, 2 Next, 4 Finish (in Next's place), 8 a disabled Finish.
        ''' </summary>
        Public Sub SetWizButtons(ByVal flags As Integer)
            buttonBack.Enabled = (flags And 1) <> 0
            Dim finish As Boolean = (flags And (4 Or 8)) <> 0
            buttonFinish.Visible = finish
            buttonFinish.Enabled = (flags And 4) <> 0
            buttonNext.Visible = Not finish
            buttonNext.Enabled = (flags And 2) <> 0
        End Sub

        ''' <summary>
        ''' PSM_ENABLEWIZBUTTONS: the buttons in mask (1 Back, 2 Next, 4 Finish, 16 Cancel) are
        ''' enabled where state has their bit.
        ''' </summary>
        Public Sub EnableWizButtons(ByVal state As Integer, ByVal mask As Integer)
            If (mask And 1) <> 0 Then buttonBack.Enabled = (state And 1) <> 0
            If (mask And 2) <> 0 Then buttonNext.Enabled = (state And 2) <> 0
            If (mask And 4) <> 0 Then buttonFinish.Enabled = (state And 4) <> 0
            If (mask And 16) <> 0 Then buttonCancel.Enabled = (state And 16) <> 0
        End Sub

        ''' <summary>
        ''' PSBTN_BACK 0, PSBTN_NEXT 1, PSBTN_FINISH 2, PSBTN_CANCEL 5. Back and Next ask the page
        ''' first: -1 in DWL_MSGRESULT stays, a template id goes to that page, 0 to the neighbour.
        ''' </summary>
        Public Sub PressButton(ByVal button As Integer)
            Select Case button
                Case 0, 1
                    Dim result As Integer = Notify(current, If(button = 0, PSN_WIZBACK, PSN_WIZNEXT))
                    If result = -1 Then Exit Sub
                    Dim target As Integer = If(button = 0, current - 1, current + 1)
                    If result <> 0 Then target = pages.FindIndex(Function(psp) psp.pszTemplate.ToInt32() = result)
                    If target >= 0 AndAlso target < pages.Count Then ShowPage(target)
                Case 2
                    If Notify(current, PSN_WIZFINISH) <> 0 Then Exit Sub
                    Finished = True
                    Close()
                Case 5
                    ' Cancel closes at once, where a Windows wizard first sends PSN_QUERYCANCEL,
                    ' which a page can refuse, and then PSN_RESET.
                    Close()
            End Select
        End Sub

        Private Sub ShowPage(ByVal index As Integer)
            If panels(index) Is Nothing Then CreatePage(index)
            If current >= 0 Then panels(current).Visible = False
            current = index

            Dim psp As PROPSHEETPAGE = pages(index)
            header.Visible = (psp.dwFlags And PSP_HIDEHEADER) = 0
            headerTitle.Text = If((psp.dwFlags And PSP_USEHEADERTITLE) <> 0, Marshal.PtrToStringUni(psp.pszHeaderTitle), "")
            headerSubTitle.Text = If((psp.dwFlags And PSP_USEHEADERSUBTITLE) <> 0, Marshal.PtrToStringUni(psp.pszHeaderSubTitle), "")
            panels(index).Visible = True
            panels(index).BringToFront()
            ' The answer is dropped, so a page cannot return -1 or a template id to move on as it
            ' can in Windows.
            Notify(index, PSN_SETACTIVE)
        End Sub

        Private Sub CreatePage(ByVal index As Integer)
            Dim psp As PROPSHEETPAGE = pages(index)
            Dim template As DialogTemplate = DialogTemplate.Find(psp)
            Dim panel As New Panel
            If (psp.dwFlags And PSP_HIDEHEADER) <> 0 Then
                panel.Bounds = New Drawing.Rectangle(0, 0, ClientSize.Width, ClientSize.Height - BUTTON_BAR)
                panel.BackColor = Drawing.Color.White
            Else
                panel.Bounds = New Drawing.Rectangle(20, HEADER_HEIGHT + 8, pageArea.Width, pageArea.Height)
            End If
            panel.Visible = False
            DataOf(panel).Id = template.Id
            DataOf(panel).ClassName = "#32770"
            DataOf(panel).DlgProc = psp.pfnDlgProc
            Controls.Add(panel)
            panels(index) = panel

            For Each item As DialogTemplate.Item In template.Items
                Dim ctl As Control = item.Create()
                DataOf(ctl).Id = item.Id
                DataOf(ctl).ClassName = item.ClassName
                DataOf(ctl).Style = item.Style
                If TypeOf ctl Is ButtonBase Then
                    Dim id As Integer = item.Id
                    ' Only buttons report to the procedure; edit and combo box changes such as
                    ' EN_CHANGE or CBN_SELCHANGE, which Windows sends to the page, never arrive
                    ' here.
                    AddHandler ctl.Click, Sub() psp.pfnDlgProc(panel.Handle, WM_COMMAND, New IntPtr((BN_CLICKED << 16) Or id), ctl.Handle)
                End If
                panel.Controls.Add(ctl)
                ctl.CreateControl()
            Next
            panel.CreateControl()

            ' lParam is zero, where Windows passes a pointer to the page's PROPSHEETPAGE.
            psp.pfnDlgProc(panel.Handle, WM_INITDIALOG, IntPtr.Zero, IntPtr.Zero)
        End Sub

        ''' <summary>
        ''' Sends WM_NOTIFY with an NMHDR; the answer is DWL_MSGRESULT when the page handled it.
        ''' </summary>
        Private Function Notify(ByVal index As Integer, ByVal code As Integer) As Integer
            Dim panel As Panel = panels(index)
            Dim data As WindowData = DataOf(panel)
            ' A bare NMHDR with idFrom zero, where Windows sends these codes in a PSHNOTIFY, an
            ' NMHDR followed by an lParam.
            Dim hdr As New NMHDR
            hdr.hwndFrom = Handle
            hdr.code = code
            Dim ptr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(hdr))
            Try
                Marshal.StructureToPtr(hdr, ptr, False)
                data.MsgResult = 0
                If data.DlgProc(panel.Handle, WM_NOTIFY, IntPtr.Zero, ptr) Then Return data.MsgResult
                Return 0
            Finally
                Marshal.FreeHGlobal(ptr)
            End Try
        End Function

    End Class
End Namespace
