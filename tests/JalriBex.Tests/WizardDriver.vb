''' <summary>
''' Clicks through the wizard as a user would: Start runs the program's Main, and a timer on its
''' message loop takes the steps one by one. A step returns True when done; clicks are posted, so
''' a message box they open can be answered by the next step.
''' </summary>
Friend Class WizardDriver

    Public Const ID_BACK As Integer = &H3023
    Public Const ID_NEXT As Integer = &H3024
    Public Const ID_FINISH As Integer = &H3025
    Public Const ID_CANCEL As Integer = 2

    Private ReadOnly steps As New Queue(Of Func(Of Boolean))
    Private ReadOnly messages As New List(Of String)

    Public Sub Add(ByVal stepDone As Func(Of Boolean))
        steps.Enqueue(stepDone)
    End Sub

    Public Sub Act(ByVal action As Action)
        steps.Enqueue(Function()
                          action()
                          Return True
                      End Function)
    End Sub

    ''' <summary>
    ''' Runs start (the program's Main) until the wizard closes, and fails when a step did not
    ''' happen within the time.
    ''' </summary>
    Public Sub Start(ByVal start As Action)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Dim timer As New Timer
        timer.Interval = 100
        AddHandler timer.Tick, Sub()
                                   If steps.Count > 0 AndAlso steps.Peek()() Then steps.Dequeue()
                                   If watch.Elapsed.TotalSeconds > 60 Then
                                       timer.Stop()
                                       For Each form As Form In Application.OpenForms.Cast(Of Form).ToList()
                                           form.Close()
                                       Next
                                   End If
                               End Sub
        timer.Start()
        start()
        timer.Stop()
        Assert.True(steps.Count = 0, "the wizard closed with " & steps.Count & " steps not done; message boxes seen: " & String.Join(", ", messages))
    End Sub

    Public Shared Function Sheet() As Form
        Return Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(form) form.GetType().Name = "WizardSheet")
    End Function

    ''' <summary>
    ''' The page on show, found by a control it holds.
    ''' </summary>
    Public Shared Function OnPage(ByVal controlId As Integer) As Boolean
        Return PageControl(controlId) IsNot Nothing
    End Function

    Public Shared Function PageControl(ByVal controlId As Integer) As Control
        If Sheet() Is Nothing Then Return Nothing
        For Each page As Control In Sheet().Controls
            If TypeOf page Is Panel AndAlso page.Visible Then
                Dim hWnd As IntPtr = GetDlgItem(page.Handle, controlId)
                If hWnd <> IntPtr.Zero Then Return Control.FromHandle(hWnd)
            End If
        Next
        Return Nothing
    End Function

    Public Shared Function SheetButton(ByVal id As Integer) As Button
        Return CType(Control.FromHandle(GetDlgItem(Sheet().Handle, id)), Button)
    End Function

    ''' <summary>
    ''' Posts a click on a page's radio or push button, or on a sheet button.
    ''' </summary>
    Public Sub Click(ByVal id As Integer, Optional ByVal onSheet As Boolean = False)
        Act(Sub()
                Dim target As Control = If(onSheet, SheetButton(id), PageControl(id))
                Sheet().BeginInvoke(New Action(Sub()
                                                   If TypeOf target Is RadioButton Then CType(target, RadioButton).PerformClick() Else CType(target, Button).PerformClick()
                                               End Sub))
            End Sub)
    End Sub

    Public Sub SetText(ByVal id As Integer, ByVal text As String)
        Act(Sub() PageControl(id).Text = text)
    End Sub

    ''' <summary>
    ''' Waits for a message box with this caption and answers it.
    ''' </summary>
    Public Sub ExpectMessage(ByVal caption As String)
        Add(Function()
                Dim box As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(form) form.Text = caption)
                If box Is Nothing Then Return False
                messages.Add(caption)
                box.Close()
                Return True
            End Function)
    End Sub

    Public Sub WaitFor(ByVal controlId As Integer)
        Add(Function() OnPage(controlId))
    End Sub

End Class
