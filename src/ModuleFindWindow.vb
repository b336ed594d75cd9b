' Finds the top-level window that owns one of the program's known child windows, chosen by an id
' from 0 to 4. FindMyWindow clears a module-level handle and enumerates top-level windows with the
' id as lParam. EnumProc maps the id to a fixed child caption, stores the first top-level window
' that has such a child, and stops the enumeration. The stored handle is returned, or IntPtr.Zero
' when nothing matches.
Imports FVAPI_APP

Module ModuleFindWindow
    Const WINDOWTITLE_BACKUP_RESTORE_WIZARD As String = "Fax Voip T.38 Console Backup or Restore Wizard"
    Public Const WINDOWTITLE_BACKUP_RESTORE_WIZARD_CHILD As String = "Fax Voip T.38 Console Backup or Restore Wizard mnbvcxz"

    Const WINDOWTITLE_SETUP As String = "Fax Voip T.38 Console Control Panel"
    Const WINDOWTITLE_SETUP_CHILD As String = "Fax Voip T.38 Console Control Panel zxcvbnm"

    Const WINDOWTITLE_CONSOLE As String = "Fax Voip T.38 Console"
    Const WINDOWTITLE_CONSOLE_CHILD As String = "Fax Voip T.38 Console mnbvcxz"

    Const WINDOWTITLE_SEND_FAX_WIZARD As String = "Fax Voip T.38 Console Send Fax Wizard"
    Const WINDOWTITLE_SEND_FAX_WIZARD_CHILD As String = "Fax Voip T.38 Console Send Fax Wizard zxcvbnm"

    Const WINDOWTITLE_SEND_AUDIO_WIZARD As String = "Fax Voip T.38 Console Send Audio Message Wizard"
    Const WINDOWTITLE_SEND_AUDIO_WIZARD_CHILD As String = "Fax Voip T.38 Console Send Audio Message Wizard zxcvbnm"


    ''' <summary>
    ''' Carries EnumProc's match back to FindMyWindow, so each search overwrites the previous
    ''' result.
    ''' </summary>
    Dim hwndEnumTarget As IntPtr = IntPtr.Zero

    Public Function FindMyWindow(ByVal window_id As Integer) As IntPtr

        ' Cleared first so that a failed search returns IntPtr.Zero rather than a handle left over
        ' from an earlier call.
        hwndEnumTarget = IntPtr.Zero

        ' We use EnumWindows to look at
        ' all top-level windows.
        m_Window.EnumWindows(AddressOf EnumProc, window_id)


        ' If hwndEnumTarget is 0, we didn't find the
        ' target application. Return 0.


        ' Return the window handle.
        FindMyWindow = hwndEnumTarget
    End Function


    ' This is called by EnumWindows for each top-level
    ' window. Return "False" to stop enumerating.

    Private Function EnumProc(ByVal app_hwnd As IntPtr, ByVal lParam As Integer) As Boolean

        Dim hwndChild As IntPtr

        Dim title As String = StrDup(256, vbNullChar)

        Dim title_len As Integer = m_Window.GetWindowText(app_hwnd, title, Len(title) + 1)
        title = title.Substring(0, title_len)


        ' The id picks the child caption: 0 is the backup/restore wizard, 1 the control panel, 2
        ' the console, 3 the send fax wizard and 4 the send audio wizard. Any other id matches
        ' nothing, so the enumeration runs to the end.
        If lParam = 0 Then
            ' Check for the main window.
            hwndChild = m_Window.FindWindowEx(app_hwnd, 0, vbNullString, WINDOWTITLE_BACKUP_RESTORE_WIZARD_CHILD)
            If hwndChild <> 0 Then
                ' We found the window.
                ' Save the result and stop enumerating.
                hwndEnumTarget = app_hwnd
                Return False
            End If
        ElseIf lParam = 1 Then
            hwndChild = m_Window.FindWindowEx(app_hwnd, 0, vbNullString, WINDOWTITLE_SETUP_CHILD)
            If hwndChild <> 0 Then
                hwndEnumTarget = app_hwnd
                Return False
            End If
        ElseIf lParam = 2 Then
            hwndChild = m_Window.FindWindowEx(app_hwnd, 0, vbNullString, WINDOWTITLE_CONSOLE_CHILD)
            If hwndChild <> 0 Then
                hwndEnumTarget = app_hwnd
                Return False
            End If
        ElseIf lParam = 3 Then
            hwndChild = m_Window.FindWindowEx(app_hwnd, 0, vbNullString, WINDOWTITLE_SEND_FAX_WIZARD_CHILD)
            If hwndChild <> 0 Then
                hwndEnumTarget = app_hwnd
                Return False
            End If
        ElseIf lParam = 4 Then
            hwndChild = m_Window.FindWindowEx(app_hwnd, 0, vbNullString, WINDOWTITLE_SEND_AUDIO_WIZARD_CHILD)
            If hwndChild <> 0 Then
                hwndEnumTarget = app_hwnd
                Return False
            End If
        End If

        ' Return True to continue the enumeration.
        Return True
    End Function
End Module
