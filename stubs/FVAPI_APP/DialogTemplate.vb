' Stand-in for the maker's FVAPI_APP library, property sheet part: the dialog templates Windows
' would load from the program's resources. They come from the resource script (.rc) the program
' embeds: one "id DIALOGEX x, y, cx, cy" block a template, BEGIN, then
' CONTROL "text", id, "class", style, x, y, cx, cy lines, END. Sizes are dialog units.
Namespace FVAPI_APP
    ''' <summary>
    ''' Reads each embedded .rc script of an assembly once, caches its templates by id and builds
    ''' controls from them; only DIALOGEX headers and CONTROL lines are parsed, so short forms such
    ''' as PUSHBUTTON or LTEXT, which the resource compiler turns into controls, give nothing here.
    ''' </summary>
    Friend Class DialogTemplate

        ' Dialog units to pixels for the font the controls use here.
        Private Const UNIT_X As Double = 1.75
        ''' <summary>
        ''' Both factors are fixed, where Windows scales dialog units by each dialog's font, so
        ''' sizes can differ from a real dialog's.
        ''' </summary>
        Private Const UNIT_Y As Double = 1.875

        Private Shared ReadOnly Styles As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
            {"WS_VISIBLE", &H10000000}, {"WS_CHILD", &H40000000}, {"WS_TABSTOP", &H10000}, {"WS_BORDER", &H800000},
            {"BS_PUSHBUTTON", 0}, {"BS_AUTOCHECKBOX", 3}, {"BS_AUTORADIOBUTTON", 9},
            {"SS_LEFT", 0}, {"ES_AUTOHSCROLL", &H80}, {"CBS_DROPDOWNLIST", 3}}

        Private Shared ReadOnly Cache As New Dictionary(Of Reflection.Assembly, Dictionary(Of Integer, DialogTemplate))

        Public Class Item
            Public Text As String
            Public Id As Integer
            Public ClassName As String
            Public Style As Integer
            Public Bounds As Drawing.Rectangle

            ''' <summary>
            ''' The Windows Forms control for the class and style.
            ''' </summary>
            Public Function Create() As Control
                Dim ctl As Control
                Select Case ClassName.ToLowerInvariant()
                    Case "button"
                        Select Case Style And &HF
                            Case 3
                                ctl = New CheckBox
                            Case 9
                                ctl = New RadioButton
                            Case Else
                                ctl = New Button
                        End Select
                    Case "edit"
                        ctl = New TextBox
                    Case "combobox"
                        Dim combo As New ComboBox
                        If (Style And 3) = 3 Then combo.DropDownStyle = ComboBoxStyle.DropDownList
                        ctl = combo
                    Case "msctls_progress32"
                        ctl = New ProgressBar
                    ' Any other class becomes a Label, unlike Windows, which creates a control of
                    ' the named class.
                    Case Else
                        ctl = New Label
                End Select
                ctl.Text = Text
                ctl.Bounds = Bounds
                ctl.Visible = (Style And WS_VISIBLE) <> 0
                Return ctl
            End Function
        End Class

        Public Id As Integer
        Public PixelSize As Drawing.Size
        Public ReadOnly Items As New List(Of Item)

        ''' <summary>
        ''' The template a page names, from the script of the program that owns its procedure.
        ''' </summary>
        Public Shared Function Find(ByVal psp As PROPSHEETPAGE) As DialogTemplate
            Dim owner As Reflection.Assembly = psp.pfnDlgProc.Method.Module.Assembly
            If Not Cache.ContainsKey(owner) Then Cache(owner) = Load(owner)
            Return Cache(owner)(psp.pszTemplate.ToInt32())
        End Function

        Private Shared Function Load(ByVal owner As Reflection.Assembly) As Dictionary(Of Integer, DialogTemplate)
            Dim templates As New Dictionary(Of Integer, DialogTemplate)
            Dim header As New Text.RegularExpressions.Regex("^\s*(\d+)\s+DIALOGEX\s+(\d+)\s*,\s*(\d+)\s*,\s*(\d+)\s*,\s*(\d+)", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim control As New Text.RegularExpressions.Regex("^\s*CONTROL\s+""((?:[^""]|"""")*)""\s*,\s*(-?\d+)\s*,\s*""([^""]+)""\s*,\s*([^,]+),\s*(\d+)\s*,\s*(\d+)\s*,\s*(\d+)\s*,\s*(\d+)", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim current As DialogTemplate = Nothing

            For Each name As String In owner.GetManifestResourceNames()
                If Not name.EndsWith(".rc", StringComparison.OrdinalIgnoreCase) Then Continue For
                Using reader As New IO.StreamReader(owner.GetManifestResourceStream(name))
                    Do
                        Dim line As String = reader.ReadLine()
                        If line Is Nothing Then Exit Do
                        Dim m As Text.RegularExpressions.Match = header.Match(line)
                        If m.Success Then
                            current = New DialogTemplate
                            current.Id = CInt(m.Groups(1).Value)
                            current.PixelSize = New Drawing.Size(CInt(CInt(m.Groups(4).Value) * UNIT_X), CInt(CInt(m.Groups(5).Value) * UNIT_Y))
                            templates(current.Id) = current
                            Continue Do
                        End If
                        m = control.Match(line)
                        If m.Success AndAlso current IsNot Nothing Then
                            Dim item As New Item
                            item.Text = m.Groups(1).Value.Replace("""""", """")
                            item.Id = CInt(m.Groups(2).Value)
                            item.ClassName = m.Groups(3).Value
                            item.Style = ParseStyle(m.Groups(4).Value)
                            item.Bounds = New Drawing.Rectangle(CInt(CInt(m.Groups(5).Value) * UNIT_X), CInt(CInt(m.Groups(6).Value) * UNIT_Y), CInt(CInt(m.Groups(7).Value) * UNIT_X), CInt(CInt(m.Groups(8).Value) * UNIT_Y))
                            current.Items.Add(item)
                        End If
                    Loop
                End Using
            Next
            Return templates
        End Function

        Private Shared Function ParseStyle(ByVal text As String) As Integer
            Dim style As Integer = 0
            For Each part As String In text.Split("|"c)
                Dim token As String = part.Trim()
                ' Style names not listed above and numeric styles add nothing, unlike the resource
                ' compiler.
                If Styles.ContainsKey(token) Then style = style Or Styles(token)
            Next
            Return style
        End Function

    End Class
End Namespace
