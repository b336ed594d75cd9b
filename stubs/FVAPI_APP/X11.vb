' Stand-in for the maker's FVAPI_APP library, window part: the X display calls behind the Win32
' calls that reach other processes' windows (EnumWindows, GetWindowText, FindWindowEx by title,
' IsIconic, ShowWindow, SetForegroundWindow, WM_CLOSE). Each call opens its own connection to the
' display named by DISPLAY; with no display there are no windows. X errors (a window that went away
' meanwhile) are ignored for the length of the call.
Namespace FVAPI_APP
    ''' <summary>
    ''' Each public call goes through Run, which opens the display, swaps in a handler that ignores
    ''' X errors and calls XSync before restoring the old one so errors of that call reach it; Named
    ''' steps from a frame to the titled client window that the state, focus and close calls aim at.
    ''' </summary>
    Friend NotInheritable Class X11

        Private Const LIB_X11 As String = "libX11.so.6"
        Private Const ClientMessage As Integer = 33
        Private Const SubstructureNotifyMask As Integer = &H80000
        Private Const SubstructureRedirectMask As Integer = &H100000
        Private Const IconicState As Integer = 3
        Private Const IsUnmapped As Integer = 0

        <StructLayout(LayoutKind.Sequential)>
        Private Structure XClientMessageEvent
            Public type As Integer
            Public serial As IntPtr
            Public send_event As Integer
            Public display As IntPtr
            Public window As IntPtr
            Public message_type As IntPtr
            Public format As Integer
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=17)>
            Public data As IntPtr()
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Private Structure XWindowAttributes
            Public x, y, width, height, border_width, depth As Integer
            Public visual, root As IntPtr
            Public c_class, bit_gravity, win_gravity, backing_store As Integer
            Public backing_planes, backing_pixel As IntPtr
            Public save_under As Integer
            Public colormap As IntPtr
            Public map_installed, map_state As Integer
            Public all_event_masks, your_event_mask, do_not_propagate_mask As IntPtr
            Public override_redirect As Integer
            Public screen As IntPtr
        End Structure

        Private Delegate Function XErrorHandler(ByVal display As IntPtr, ByVal errorEvent As IntPtr) As Integer

        <DllImport(LIB_X11)> Private Shared Function XOpenDisplay(ByVal name As IntPtr) As IntPtr
        End Function
        <DllImport(LIB_X11)> Private Shared Function XCloseDisplay(ByVal display As IntPtr) As Integer
        End Function
        <DllImport(LIB_X11)> Private Shared Function XDefaultRootWindow(ByVal display As IntPtr) As IntPtr
        End Function
        <DllImport(LIB_X11)> Private Shared Function XQueryTree(ByVal display As IntPtr, ByVal w As IntPtr, ByRef root As IntPtr, ByRef parent As IntPtr, ByRef children As IntPtr, ByRef count As Integer) As Integer
        End Function
        <DllImport(LIB_X11)> Private Shared Function XFetchName(ByVal display As IntPtr, ByVal w As IntPtr, ByRef name As IntPtr) As Integer
        End Function
        <DllImport(LIB_X11)> Private Shared Function XFree(ByVal data As IntPtr) As Integer
        End Function
        <DllImport(LIB_X11)> Private Shared Function XInternAtom(ByVal display As IntPtr, ByVal name As String, ByVal onlyIfExists As Boolean) As IntPtr
        End Function
        <DllImport(LIB_X11)> Private Shared Function XSendEvent(ByVal display As IntPtr, ByVal w As IntPtr, ByVal propagate As Boolean, ByVal mask As IntPtr, ByRef e As XClientMessageEvent) As Integer
        End Function
        <DllImport(LIB_X11)> Private Shared Function XRaiseWindow(ByVal display As IntPtr, ByVal w As IntPtr) As Integer
        End Function
        <DllImport(LIB_X11)> Private Shared Function XMapRaised(ByVal display As IntPtr, ByVal w As IntPtr) As Integer
        End Function
        <DllImport(LIB_X11)> Private Shared Function XUnmapWindow(ByVal display As IntPtr, ByVal w As IntPtr) As Integer
        End Function
        <DllImport(LIB_X11)> Private Shared Function XSetInputFocus(ByVal display As IntPtr, ByVal w As IntPtr, ByVal revertTo As Integer, ByVal time As IntPtr) As Integer
        End Function
        <DllImport(LIB_X11)> Private Shared Function XGetWindowAttributes(ByVal display As IntPtr, ByVal w As IntPtr, ByRef attributes As XWindowAttributes) As Integer
        End Function
        <DllImport(LIB_X11)> Private Shared Function XGetWindowProperty(ByVal display As IntPtr, ByVal w As IntPtr, ByVal prop As IntPtr, ByVal offset As IntPtr, ByVal length As IntPtr, ByVal delete As Boolean, ByVal reqType As IntPtr, ByRef actualType As IntPtr, ByRef actualFormat As Integer, ByRef nItems As IntPtr, ByRef bytesAfter As IntPtr, ByRef prop_return As IntPtr) As Integer
        End Function
        <DllImport(LIB_X11)> Private Shared Function XSetErrorHandler(ByVal handler As XErrorHandler) As IntPtr
        End Function
        <DllImport(LIB_X11, EntryPoint:="XSetErrorHandler")> Private Shared Function XRestoreErrorHandler(ByVal handler As IntPtr) As IntPtr
        End Function
        <DllImport(LIB_X11)> Private Shared Function XSync(ByVal display As IntPtr, ByVal discard As Boolean) As Integer
        End Function

        Private Shared ReadOnly IgnoreErrors As XErrorHandler = Function(display As IntPtr, errorEvent As IntPtr) 0

        ''' <summary>
        ''' Runs work on a fresh display connection, or gives fallback when there is no display.
        ''' </summary>
        Private Shared Function Run(Of T)(ByVal work As Func(Of IntPtr, T), ByVal fallback As T) As T
            Dim display As IntPtr
            Try
                display = XOpenDisplay(IntPtr.Zero)
            Catch ex As DllNotFoundException
                Return fallback
            End Try
            If display = IntPtr.Zero Then Return fallback
            Dim previous As IntPtr = XSetErrorHandler(IgnoreErrors)
            Try
                Dim result As T = work(display)
                XSync(display, False)
                Return result
            Finally
                XRestoreErrorHandler(previous)
                XCloseDisplay(display)
            End Try
        End Function

        Private Shared Function QueryChildren(ByVal display As IntPtr, ByVal w As IntPtr) As List(Of IntPtr)
            Dim list As New List(Of IntPtr)
            Dim root, parent, children As IntPtr
            Dim count As Integer
            If w = IntPtr.Zero Then w = XDefaultRootWindow(display)
            If XQueryTree(display, w, root, parent, children, count) <> 0 AndAlso children <> IntPtr.Zero Then
                For i As Integer = 0 To count - 1
                    list.Add(Marshal.ReadIntPtr(children, i * IntPtr.Size))
                Next
                XFree(children)
            End If
            Return list
        End Function

        Private Shared Function FetchName(ByVal display As IntPtr, ByVal w As IntPtr) As String
            Dim name As IntPtr
            If XFetchName(display, w, name) = 0 OrElse name = IntPtr.Zero Then Return ""
            Dim text As String = Marshal.PtrToStringAnsi(name)
            XFree(name)
            Return text
        End Function

        ''' <summary>
        ''' The named window of a top-level: itself, or under a window manager's frame its first
        ''' named descendant.
        ''' </summary>
        Private Shared Function Named(ByVal display As IntPtr, ByVal w As IntPtr) As IntPtr
            If FetchName(display, w) <> "" Then Return w
            For Each child As IntPtr In QueryChildren(display, w)
                Dim found As IntPtr = Named(display, child)
                If found <> IntPtr.Zero Then Return found
            Next
            Return IntPtr.Zero
        End Function

        Private Shared Function SendClientMessage(ByVal display As IntPtr, ByVal target As IntPtr, ByVal window As IntPtr, ByVal messageType As String, ByVal mask As Integer, ByVal ParamArray data() As IntPtr) As Integer
            Dim e As New XClientMessageEvent
            e.type = ClientMessage
            e.window = window
            e.message_type = XInternAtom(display, messageType, False)
            e.format = 32
            e.data = New IntPtr(16) {}
            data.CopyTo(e.data, 0)
            Return XSendEvent(display, target, False, New IntPtr(mask), e)
        End Function

        ''' <summary>
        ''' The children of a window, top-level windows for IntPtr.Zero (the root).
        ''' </summary>
        Public Shared Function Children(ByVal w As IntPtr) As List(Of IntPtr)
            ' Under a reparenting window manager the root's children are its frames, not the
            ' application windows EnumWindows lists.
            Return Run(Function(display) QueryChildren(display, w), New List(Of IntPtr))
        End Function

        Public Shared Function Name(ByVal w As IntPtr) As String
            Return Run(Function(display) FetchName(display, w), "")
        End Function

        ''' <summary>
        ''' The first window named so anywhere below w, depth first.
        ''' </summary>
        Public Shared Function FindByName(ByVal w As IntPtr, ByVal windowName As String) As IntPtr
            Dim search As Func(Of IntPtr, IntPtr, IntPtr) = Nothing
            search = Function(display, parent)
                         For Each child As IntPtr In QueryChildren(display, parent)
                             ' Every descendant is searched, where FindWindowEx looks only at
                             ' direct children.
                             If FetchName(display, child) = windowName Then Return child
                             Dim found As IntPtr = search(display, child)
                             If found <> IntPtr.Zero Then Return found
                         Next
                         Return IntPtr.Zero
                     End Function
            Return Run(Function(display) search(display, w), IntPtr.Zero)
        End Function

        Public Shared Function IsIconic(ByVal w As IntPtr) As Boolean
            Return Run(Function(display)
                           Dim state As IntPtr = XInternAtom(display, "WM_STATE", False)
                           Dim actualType, nItems, bytesAfter, data As IntPtr
                           Dim actualFormat As Integer
                           Dim iconic As Boolean = False
                           If XGetWindowProperty(display, Named(display, w), state, IntPtr.Zero, New IntPtr(2), False, state, actualType, actualFormat, nItems, bytesAfter, data) = 0 AndAlso data <> IntPtr.Zero Then
                               iconic = (nItems.ToInt64() > 0 AndAlso Marshal.ReadInt32(data) = IconicState)
                               XFree(data)
                           End If
                           Return iconic
                       End Function, False)
        End Function

        Public Shared Function ShowWindow(ByVal w As IntPtr, ByVal show As Boolean) As Boolean
            Return Run(Function(display)
                           If show Then XMapRaised(display, w) Else XUnmapWindow(display, w)
                           ' True whenever a display opened, where Win32 ShowWindow reports
                           ' whether the window was visible before.
                           Return True
                       End Function, False)
        End Function

        ''' <summary>
        ''' Raises the window and asks the window manager, where there is one, to activate it.
        ''' </summary>
        Public Shared Function Activate(ByVal w As IntPtr) As Boolean
            Return Run(Function(display)
                           Dim target As IntPtr = Named(display, w)
                           XRaiseWindow(display, w)
                           SendClientMessage(display, XDefaultRootWindow(display), target, "_NET_ACTIVE_WINDOW", SubstructureRedirectMask Or SubstructureNotifyMask, New IntPtr(1))
                           XSetInputFocus(display, target, 2, IntPtr.Zero)
                           ' True whenever a display opened, whether or not the window manager
                           ' activated the window; Win32 SetForegroundWindow returns zero when it
                           ' refuses.
                           Return True
                       End Function, False)
        End Function

        ''' <summary>
        ''' Asks the window to close (WM_DELETE_WINDOW, what the close box sends) and, as
        ''' SendMessage does, waits a while for it to go away or be hidden.
        ''' </summary>
        Public Shared Sub CloseWindow(ByVal w As IntPtr)
            Dim target As IntPtr = Run(Function(display)
                                           Dim window As IntPtr = Named(display, w)
                                           ' A client that does not list WM_DELETE_WINDOW in its
                                           ' WM_PROTOCOLS ignores this, where WM_CLOSE on Windows
                                           ' destroys the window by default.
                                           SendClientMessage(display, window, window, "WM_PROTOCOLS", 0, XInternAtom(display, "WM_DELETE_WINDOW", False), IntPtr.Zero)
                                           Return window
                                       End Function, IntPtr.Zero)
            If target = IntPtr.Zero Then Exit Sub
            ' Up to 50 checks 100 ms apart, about 5 seconds, then returns even if the window is
            ' still mapped; SendMessage waits only until the window procedure has handled
            ' WM_CLOSE.
            For i As Integer = 1 To 50
                Dim open As Boolean = Run(Function(display)
                                              Dim attributes As New XWindowAttributes
                                              Return XGetWindowAttributes(display, target, attributes) <> 0 AndAlso attributes.map_state <> IsUnmapped
                                          End Function, False)
                If Not open Then Exit Sub
                Threading.Thread.Sleep(100)
            Next
        End Sub

    End Class
End Namespace
