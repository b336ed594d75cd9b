' Upgrades stored settings: two routines rewrite registry data under the T38Console key, and the
' rest normalize single setting values. The registry routines first call m_Authorization on their
' key. They then delete the obsolete ...MS subkeys and walk the numbered entries 1..MaxID,
' renaming template values from the ...BuiltIn_ form to the plain form through m_Reestr.
' SetRtpIpPorts makes the RTP port bounds even and hands them to SetPorts for clamping. Each
' Correct_ function takes its value ByRef, rewrites it into a fixed form and returns True only
' when the result differs from the input, so callers can tell whether anything changed.
Partial Module ModuleUpgradeSettings

    ''' <summary>
    ''' Gatekeeper modes; Correct_h323_numbers adds the H.235 login only for GK_UseIfAvailable or
    ''' GK_Require, never for GK_DoNotUse.
    ''' </summary>
    Private Enum H323GKmode
        GK_DoNotUse = 0
        GK_UseIfAvailable = 1
        GK_Require = 2
    End Enum

    '********************************************************************
#Region " reestr ConvertOutgoingMethods_8_3_1_To_9_1_1()"
    '********************************************************************
    Public Sub ConvertOutgoingMethods_8_3_1_To_9_1_1()
        ' Deletes the EmailMS, FolderMS and PrintingMS subkeys, then renames the ten fax and audio
        ' template values in every numbered Email entry; the m_Authorization call runs before any
        ' delete or rename.
        Dim regkey_base As String
        Dim i As Integer
        Dim max_id As Integer
        Dim oldkey_index As String
        Dim str_res As String
        Dim ResKey As IntPtr
        '
        Call m_Authorization.DoFullAccessRegistryEntry("MACHINE\SOFTWARE\SolmeNex\T38Console\OutgoingMethods")
        '
        'delete EmailMS
        ResKey = HKEY_LOCAL_MACHINE
        str_res = "SOFTWARE\SolmeNex\T38Console\OutgoingMethods\EmailMS"
        Call m_Reestr.SHDeleteKey(ResKey, str_res)
        '
        'delete FolderMS
        ResKey = HKEY_LOCAL_MACHINE
        str_res = "SOFTWARE\SolmeNex\T38Console\OutgoingMethods\FolderMS"
        Call m_Reestr.SHDeleteKey(ResKey, str_res)
        '
        'delete PrintingMS
        ResKey = HKEY_LOCAL_MACHINE
        str_res = "SOFTWARE\SolmeNex\T38Console\OutgoingMethods\PrintingMS"
        Call m_Reestr.SHDeleteKey(ResKey, str_res)
        '
        max_id = Val(m_Reestr.GetRegValue(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Console\OutgoingMethods\Email", "MaxID", "0", False, True))
        ' MaxID is read with default "0" and passed through Val, so a missing or non-numeric value
        ' gives 0 and skips the loop; with MaxID 3 the entries Email\1, Email\2 and Email\3 are
        ' visited in turn, whether or not each exists.
        If max_id > 0 Then
            For i = 1 To max_id
                regkey_base = "SOFTWARE\SolmeNex\T38Console\OutgoingMethods\Email\" & i.ToString
                ' Only the Templates subkey of each entry is touched, e.g. entry 2 gives
                ' ...OutgoingMethods\Email\2\Templates.
                oldkey_index = regkey_base & "\Templates"

                'convert Outputs templates
                Call m_Reestr.RenameRegValueDWORD(HKEY_LOCAL_MACHINE, oldkey_index, "OutgoingFaxBuiltIn_UseDefault", "OutgoingFax_UseDefault", False, True)
                ' The UseDefault values go through the DWORD variant, while subject, body and
                ' locale values go through RenameRegValue; each new name is the old one without
                ' "BuiltIn".
                Call m_Reestr.RenameRegValue(HKEY_LOCAL_MACHINE, oldkey_index, "OutgoingFaxBuiltIn_SubjectOK", "OutgoingFax_SubjectOK", False, True)
                Call m_Reestr.RenameRegValue(HKEY_LOCAL_MACHINE, oldkey_index, "OutgoingFaxBuiltIn_SubjectErr", "OutgoingFax_SubjectErr", False, True)
                Call m_Reestr.RenameRegValue(HKEY_LOCAL_MACHINE, oldkey_index, "OutgoingFaxBuiltIn_Body", "OutgoingFax_Body", False, True)
                Call m_Reestr.RenameRegValue(HKEY_LOCAL_MACHINE, oldkey_index, "OutgoingFaxBuiltIn_Locale", "OutgoingFax_Locale", False, True)

                ' The audio set repeats the fax set with the OutgoingAudio prefix, in the same
                ' order and with the same flags.
                Call m_Reestr.RenameRegValueDWORD(HKEY_LOCAL_MACHINE, oldkey_index, "OutgoingAudioBuiltIn_UseDefault", "OutgoingAudio_UseDefault", False, True)
                Call m_Reestr.RenameRegValue(HKEY_LOCAL_MACHINE, oldkey_index, "OutgoingAudioBuiltIn_SubjectOK", "OutgoingAudio_SubjectOK", False, True)
                Call m_Reestr.RenameRegValue(HKEY_LOCAL_MACHINE, oldkey_index, "OutgoingAudioBuiltIn_SubjectErr", "OutgoingAudio_SubjectErr", False, True)
                Call m_Reestr.RenameRegValue(HKEY_LOCAL_MACHINE, oldkey_index, "OutgoingAudioBuiltIn_Body", "OutgoingAudio_Body", False, True)
                Call m_Reestr.RenameRegValue(HKEY_LOCAL_MACHINE, oldkey_index, "OutgoingAudioBuiltIn_Locale", "OutgoingAudio_Locale", False, True)
            Next
        End If
    End Sub
#End Region
    '********************************************************************
#Region " reestr ConvertMail2FaxRule_8_3_1_To_9_1_1()"
    '********************************************************************
    Public Sub ConvertMail2FaxRules_8_3_1_To_9_1_1()
        ' Same migration as ConvertOutgoingMethods_8_3_1_To_9_1_1, applied to Mail2Fax: it removes
        ' CustomRulesMS and renames the same ten template values under each numbered CustomRules
        ' entry.
        Dim regkey_base As String
        Dim i As Integer
        Dim max_id As Integer
        Dim oldkey_index As String
        Dim str_res As String
        Dim ResKey As IntPtr
        '
        Call m_Authorization.DoFullAccessRegistryEntry("MACHINE\SOFTWARE\SolmeNex\T38Console\Mail2Fax")
        '
        'delete CustomRulesMS
        ResKey = HKEY_LOCAL_MACHINE
        str_res = "SOFTWARE\SolmeNex\T38Console\Mail2Fax\CustomRulesMS"
        Call m_Reestr.SHDeleteKey(ResKey, str_res)

        max_id = Val(m_Reestr.GetRegValue(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Console\Mail2Fax\CustomRules", "MaxID", "0", False, True))
        ' A missing or non-numeric MaxID becomes 0 through Val, so nothing is renamed; otherwise
        ' every index 1..MaxID is visited.
        If max_id > 0 Then
            For i = 1 To max_id
                regkey_base = "SOFTWARE\SolmeNex\T38Console\Mail2Fax\CustomRules\" & i.ToString
                oldkey_index = regkey_base & "\Templates"

                'convert Outputs templates
                Call m_Reestr.RenameRegValueDWORD(HKEY_LOCAL_MACHINE, oldkey_index, "OutgoingFaxBuiltIn_UseDefault", "OutgoingFax_UseDefault", False, True)
                Call m_Reestr.RenameRegValue(HKEY_LOCAL_MACHINE, oldkey_index, "OutgoingFaxBuiltIn_SubjectOK", "OutgoingFax_SubjectOK", False, True)
                Call m_Reestr.RenameRegValue(HKEY_LOCAL_MACHINE, oldkey_index, "OutgoingFaxBuiltIn_SubjectErr", "OutgoingFax_SubjectErr", False, True)
                Call m_Reestr.RenameRegValue(HKEY_LOCAL_MACHINE, oldkey_index, "OutgoingFaxBuiltIn_Body", "OutgoingFax_Body", False, True)
                Call m_Reestr.RenameRegValue(HKEY_LOCAL_MACHINE, oldkey_index, "OutgoingFaxBuiltIn_Locale", "OutgoingFax_Locale", False, True)

                Call m_Reestr.RenameRegValueDWORD(HKEY_LOCAL_MACHINE, oldkey_index, "OutgoingAudioBuiltIn_UseDefault", "OutgoingAudio_UseDefault", False, True)
                Call m_Reestr.RenameRegValue(HKEY_LOCAL_MACHINE, oldkey_index, "OutgoingAudioBuiltIn_SubjectOK", "OutgoingAudio_SubjectOK", False, True)
                Call m_Reestr.RenameRegValue(HKEY_LOCAL_MACHINE, oldkey_index, "OutgoingAudioBuiltIn_SubjectErr", "OutgoingAudio_SubjectErr", False, True)
                Call m_Reestr.RenameRegValue(HKEY_LOCAL_MACHINE, oldkey_index, "OutgoingAudioBuiltIn_Body", "OutgoingAudio_Body", False, True)
                Call m_Reestr.RenameRegValue(HKEY_LOCAL_MACHINE, oldkey_index, "OutgoingAudioBuiltIn_Locale", "OutgoingAudio_Locale", False, True)
            Next
        End If
    End Sub
#End Region

#Region " Set RTP-port"
    '********************************************************************
    ' RTP and RTCP use consecutive ports: RTP uses the even numbered 
    ' port, whereas RTCP uses the next port in sequence. 
    '********************************************************************
    Public Sub SetRtpIpPorts(ByRef rtpIpBase As Integer, ByRef rtpIpMax As Integer)
        ' Works on copies so the ByRef arguments change only after SetPorts has produced the final
        ' pair.
        Dim newRtpIpBase As Integer
        Dim newRtpIpMax As Integer

        ' And with &HFFFFFFFE (the Integer -2) clears bit 0, rounding an odd port down to even:
        ' 5001 becomes 5000, while 5000 stays.
        newRtpIpBase = rtpIpBase And &HFFFFFFFE
        newRtpIpMax = rtpIpMax And &HFFFFFFFE
        ' 198 is the range and 5000 the default, so base 0 yields 5000..5198. Every bound SetPorts
        ' can produce here (1024, 65500, 65530, an even input, or even base plus 198) is even, so
        ' both results stay even; e.g. 7001 and 7000 become 7000 and 7198.
        Call SetPorts(newRtpIpBase, newRtpIpMax, 198, 5000)
        rtpIpBase = newRtpIpBase
        rtpIpMax = newRtpIpMax
    End Sub

    '********************************************************************
    ' If Base = 0 then Base = default, Max = default + range
    ' Base lies in the range from 1024 to 65500
    ' if Max <= Base then Max = Base + range
    ' Max is not more than 65530
    '********************************************************************
    Private Sub SetPorts(ByRef newBase As Integer, ByRef newMax As Integer, range As Integer, dflt As Integer)
        ' Base 0 means unset: both bounds take the default and the incoming Max is discarded; the
        ' range is added only when the default is positive, so dflt 0 returns 0 and 0.
        If newBase = 0 Then
            newBase = dflt
            newMax = dflt
            If dflt > 0 Then
                newMax = newMax + range
            End If
        Else
            ' A nonzero Base is clamped to 1024..65500; a negative Base also ends at 1024.
            If newBase < 1024 Then
                newBase = 1024
            Else
                If newBase > 65500 Then
                    newBase = 65500
                End If
            End If

            ' Max must end above Base, e.g. base 8000 with max 6000 becomes 8000..8198.
            If newMax <= newBase Then
                newMax = newBase + range
            End If

            ' The cap applies after the range is added, so base 65500 with max 0 gives 65530;
            ' since 65530 exceeds the 65500 base limit, Max still ends above Base when the range
            ' is positive.
            If newMax > 65530 Then
                newMax = 65530
            End If
        End If
    End Sub
#End Region

#Region " Security & Requirements: "
    '********************************************************************
    Private Function Correct_Redundancy(ByRef str_redundancy As String) As Boolean
        ' Rebuilds the redundancy string from only its three known keys, each clamped to 0..5, so
        ' any other key in the input is dropped and the result counts as a change.
        Dim current_redundancy As String = str_redundancy
        Dim new_redundancy As String = ""
        Dim iIND As Integer
        Dim iLSEG As Integer
        Dim iHSEG As Integer

        '******************************************************************
        'remove additional parameters like Fill-bit-removal: 1, TranscodingJBIG: 1, TranscodingMMR: 1, Version: 0, VendorID: 4

        iIND = GetRedundancyValue(current_redundancy, 1)
        iLSEG = GetRedundancyValue(current_redundancy, 2)
        iHSEG = GetRedundancyValue(current_redundancy, 3)

        ' Enforces value(2) >= value(9) >= value(32767) by raising the lower-keyed values, 9 first
        ' so 2 then sees the raised value: "2:0,9:0,32767:4" becomes "2:4,9:4,32767:4", and
        ' "2:1,9:3,32767:2" becomes "2:3,9:3,32767:2".
        If iLSEG < iHSEG Then iLSEG = iHSEG
        If iIND < iLSEG Then iIND = iLSEG

        ' All three at zero give "", so an empty input stays empty and the function returns False.
        new_redundancy = RedundancyAsStr(iIND.ToString, iLSEG.ToString, iHSEG.ToString)

        If new_redundancy = current_redundancy Then
            Return False
        End If
        str_redundancy = new_redundancy
        Return True
    End Function

    ''' <summary>
    ''' Index 1, 2 and 3 select the keys "2:", "9:" and "32767:"; any other Index, a missing key or
    ''' non-numeric text returns 0.
    ''' </summary>
    Public Function GetRedundancyValue(str As String, Index As Integer) As Integer
        Dim num As Integer = 0
        Dim str_value As String
        '************************************************************
        'read the value of "2:", "9:" or "32767:" limited to 0..5
        '************************************************************
        Select Case Index
            Case 1
                If InStr(str, "2:") > 0 Then
                    ' InStr is 1-based and points at the key's first character, so Len - pos - 1
                    ' characters from the right are exactly the text after a two-character key;
                    ' the 32767 case subtracts 5 for its six-character key.
                    str_value = Trim(Right(str, Len(str) - InStr(str, "2:") - 1))
                    ' Only the first value is kept: the text is cut at the next comma, e.g.
                    ' "2:3,9:1" gives "3".
                    If InStr(str_value, ",") > 0 Then str_value = Trim(Left(str_value, InStr(str_value, ",") - 1))
                    num = Val(str_value)
                End If
            Case 2
                If InStr(str, "9:") > 0 Then
                    str_value = Trim(Right(str, Len(str) - InStr(str, "9:") - 1))
                    If InStr(str_value, ",") > 0 Then str_value = Trim(Left(str_value, InStr(str_value, ",") - 1))
                    num = Val(str_value)
                End If
            Case 3
                If InStr(str, "32767:") > 0 Then
                    str_value = Trim(Right(str, Len(str) - InStr(str, "32767:") - 5))
                    If InStr(str_value, ",") > 0 Then str_value = Trim(Left(str_value, InStr(str_value, ",") - 1))
                    num = Val(str_value)
                End If
        End Select

        ' Clamping bounds every value to 0..5, so "32767:7" reads as 5.
        If num < 0 Then num = 0
        If num > 5 Then num = 5

        Return num
    End Function
    Public Function RedundancyAsStr(strIND As String, strLS As String, strHS As String) As String
        ' Each part goes through Val, so empty or non-numeric text becomes 0; the keys always come
        ' out in the order 2, 9, 32767.
        Dim strTMP As String = "2:" & Val(strIND).ToString & ",9:" & Val(strLS).ToString & ",32767:" & Val(strHS).ToString

        ' The all-zero combination is stored as an empty string, which lets Correct_Redundancy
        ' leave an empty setting unchanged.
        If strTMP = "2:0,9:0,32767:0" Then
            Return ""
        End If

        Return strTMP
    End Function

    '********************************************************************
    Private Function Correct_Codecs(ByRef str_codecs As String) As Boolean
        ' Filters a comma list down to the nine known codec names, trimming spaces and dropping
        ' repeats.
        Dim i As Integer
        Dim x As Integer
        Dim str_tmp As String
        Dim current_codecs As String = str_codecs
        Dim new_codecs As String = ""

        '******************************************************************
        'verify that each element is from list:
        '   "G.711-uLaw-64k,G.711-ALaw-64k,G.729,G.723.1,G.726-32k,GSM-06.10,iLBC,SpeexNB,SpeexWB"

        If current_codecs <> "" Then
            x = UBound(Split(current_codecs, ",", , CompareMethod.Binary))
            For i = 0 To x
                ' Entries are trimmed before matching, so " G.729" matches, and removing that
                ' space alone makes the function return True.
                str_tmp = Trim(Split(current_codecs, ",", , CompareMethod.Binary)(i))
                Select Case str_tmp
                    Case "G.711-uLaw-64k",
                         "G.711-ALaw-64k",
                         "G.729",
                         "G.723.1",
                         "G.726-32k",
                         "GSM-06.10",
                         "iLBC",
                         "SpeexNB",
                         "SpeexWB"

                        ' A plain substring test is enough to spot repeats because no listed name
                        ' contains another listed name.
                        If InStr(new_codecs, str_tmp) = 0 Then
                            new_codecs = m_MyFunctions.AddUsingDelimiter(str_tmp, new_codecs, ",")
                        End If
                End Select
            Next
        End If

        '******************************************************************
        'if nothing is left, use iPCMU and iPCMA
        If new_codecs = "" Then
            ' With only unknown entries, e.g. "foo,bar", the result is this default; an input
            ' already equal to the default returns False.
            new_codecs = "G.711-uLaw-64k,G.711-ALaw-64k"
        End If

        If new_codecs = current_codecs Then
            Return False
        End If

        str_codecs = new_codecs
        Return True
    End Function

    '********************************************************************
    Private Function Correct_h323_numbers(ByRef h323_numbers As String, voip_username As String, h323_username As String, use_gk_mode As H323GKmode, use_h235 As Boolean, h235_login As String) As Boolean
        ' Builds the number list in three steps, each adding only what is absent: numeric,
        ' non-repeated entries from the input, then the own number, then the H.235 login.
        Dim i As Integer
        Dim x As Integer
        Dim y As Integer
        Dim z As Integer
        Dim chCnt As Integer
        Dim str_tmp As String
        Dim current_numbers As String = h323_numbers
        Dim new_numbers As String = ""
        Dim own_number As String

        '******************************************************************
        'keep only numeric elements without doublicates
        If Len(current_numbers) > 0 Then
            ' The ChNum result is used as the last index of the Split array, so a list without
            ' commas is read as a single element at index 0.
            chCnt = m_MyFunctions.ChNum(current_numbers, ",")
            For i = 0 To chCnt
                str_tmp = Split(current_numbers, ",", , CompareMethod.Binary)(i)
                ' Entries are not trimmed, so whether " 100" passes depends on IsItNumber alone.
                If m_MyFunctions.IsItNumber(str_tmp) = False Then Continue For
                'test previous elements for doublicates of current
                If i > 0 Then
                    ' A repeat is detected against the raw earlier elements, so only the first
                    ' copy is kept: "100,abc,100,200" keeps "100,200".
                    For x = 0 To i - 1
                        If str_tmp = Split(current_numbers, ",", , CompareMethod.Binary)(x) Then
                            GoTo NextNumber
                        End If
                    Next
                End If
                new_numbers = IIf(Len(new_numbers) > 0, new_numbers & "," & str_tmp, str_tmp)
NextNumber:
            Next
        End If

        '******************************************************************
        'verify that the numbers [h323_username, voip_username] is presents
        If Len(h323_username) > 0 Then
            ' The H.323 user name takes precedence; the VoIP user name is used only when it is
            ' empty, and either is added only if IsItNumber accepts it.
            own_number = h323_username
        Else
            own_number = voip_username
        End If

        If m_MyFunctions.IsItNumber(own_number) = True Then
            'test previously selected elements for doublicates of current
            If Len(new_numbers) > 0 Then
                chCnt = m_MyFunctions.ChNum(new_numbers, ",")
                For y = 0 To chCnt
                    ' Skips the append when the own number is already listed; the jump lands
                    ' before the H.235 step, which still runs.
                    If own_number = Split(new_numbers, ",", , CompareMethod.Binary)(y) Then
                        GoTo Continue1
                    End If
                Next
            End If
            new_numbers = IIf(Len(new_numbers) > 0, new_numbers & "," & own_number, own_number)
        End If
continue1:
        '******************************************************************
        'verify that the H.235 login number is presents
        If (use_gk_mode = H323GKmode.GK_Require Or use_gk_mode = H323GKmode.GK_UseIfAvailable) And use_h235 = True And m_MyFunctions.IsItNumber(h235_login) = True Then
            'test previously selected elements for doublicates of current
            If Len(new_numbers) > 0 Then
                ' Reached only with a gatekeeper mode other than GK_DoNotUse, H.235 on and a
                ' numeric login; e.g. with list "100,200", own number "300" and login "200", the
                ' result is "100,200,300".
                chCnt = m_MyFunctions.ChNum(new_numbers, ",")
                For z = 0 To chCnt
                    If h235_login = Split(new_numbers, ",", , CompareMethod.Binary)(z) Then
                        GoTo Continue2
                    End If
                Next
            End If
            new_numbers = IIf(Len(new_numbers) > 0, new_numbers & "," & h235_login, h235_login)
        End If
continue2:
        ' The comparison is textual, so a dropped entry or a removed space counts as a change.
        If new_numbers = current_numbers Then
            Return False
        End If

        h323_numbers = new_numbers
        Return True
    End Function

    '********************************************************************
    'Split the string up into pieces about ;, and insert the values into a string array.
    'am replace , to ; to save existing instaled by user extensions id ,
    'test whether the extension is intermediate or not, if not, - add
    '********************************************************************
    Public Function Correct_FileExtensions(ByRef str_extensions As String) As Boolean
        Dim i As Integer
        Dim x As Integer
        Dim str_tmp As String
        Dim current_extensions As String = str_extensions
        Dim new_extensions As String = ""

        If current_extensions <> "" Then
            ' Uppercasing and turning commas into semicolons happen before splitting, so "txt,Pdf"
            ' is treated as "TXT;PDF".
            current_extensions = UCase(current_extensions)
            current_extensions = Replace(current_extensions, ",", ";", , , CompareMethod.Binary)
            x = UBound(Split(current_extensions, ";", , CompareMethod.Binary))
            For i = 0 To x
                str_tmp = Trim(Split(current_extensions, ";", , CompareMethod.Binary)(i))
                ' A missing leading dot is added; an empty entry becomes "." and is rejected by
                ' the length test below.
                If Left(str_tmp, 1) <> "." Then
                    str_tmp = "." & str_tmp
                End If
                ' A candidate is added only if it has no inner space and is not already present as
                ' the whole list, a middle ";X;", a leading "X;" or a trailing ";X"; together
                ' these cover every position, so "txt, TXT" yields ".TXT" once.
                If Len(str_tmp) > 1 _
                 And InStr(str_tmp, " ", CompareMethod.Binary) = 0 _
                 AndAlso str_tmp <> new_extensions _
                 And InStr(new_extensions, ";" & str_tmp & ";", CompareMethod.Binary) = 0 _
                 And Not (Left(new_extensions, Len(str_tmp) + 1) = str_tmp & ";") _
                 And Not (Right(new_extensions, Len(str_tmp) + 1) = ";" & str_tmp) Then

                    new_extensions = m_MyFunctions.AddUsingDelimiter(str_tmp, new_extensions, ";")

                End If
            Next
        End If

        ' The comparison is made against the caller's string, so lowercase or commas count as a
        ' change.
        If new_extensions = str_extensions Then
            Return False
        End If

        ' E.g. "txt" becomes ".TXT" and the function returns True.
        str_extensions = new_extensions
        Return True
    End Function

    '********************************************************************
    'check that the PriorityEmail, PriorityFolder, PriorityPrinting, PriorityCustom hold the values [1, 2, 3, 4]
    '       else set values as [1, 2, 3, 4]
    '********************************************************************
    Private Function Correct_RouteOutPriority(ByRef iPriorityEmail As Integer, ByRef iPriorityFolder As Integer, ByRef iPriorityPrinting As Integer, ByRef iPriorityCustom As Integer) As Boolean

        'if [1, 2, 3, 4] not exists in set
        If Not HasPriorityValue(1, iPriorityEmail, iPriorityFolder, iPriorityPrinting, iPriorityCustom) _
            Or Not HasPriorityValue(2, iPriorityEmail, iPriorityFolder, iPriorityPrinting, iPriorityCustom) _
            Or Not HasPriorityValue(3, iPriorityEmail, iPriorityFolder, iPriorityPrinting, iPriorityCustom) _
            Or Not HasPriorityValue(4, iPriorityEmail, iPriorityFolder, iPriorityPrinting, iPriorityCustom) Then

            ' Four slots can hold 1, 2, 3 and 4 only as a permutation, so any other combination,
            ' such as 1,1,3,4 (no 2) or one containing 0, resets all four to the default order; a
            ' permutation like 2,1,4,3 is kept and returns False.
            iPriorityEmail = 1
            iPriorityFolder = 2
            iPriorityPrinting = 3
            iPriorityCustom = 4

            Return True
        End If

        Return False
    End Function

    '********************************************************************
    Private Function HasPriorityValue(iValue As Integer, iPriorityEmail As Integer, iPriorityFolder As Integer, iPriorityPrinting As Integer, iPriorityCustom As Integer) As Boolean
        If iPriorityEmail = iValue Or iPriorityFolder = iValue Or iPriorityPrinting = iValue Or iPriorityCustom = iValue Then
            Return True
        End If

        Return False
    End Function

    '********************************************************************
    ' Return True if email is valid
    '********************************************************************
    Public Function IsValidEmailAddress(str_email As String) As Boolean

        ' Only character rules are applied: exactly one "@" as counted by ChNum, and none of
        ' space, semicolon, comma, angle brackets or double quote; the parts around "@" are not
        ' examined, so "a@b" passes.
        If m_MyFunctions.ChNum(str_email, "@") <> 1 Then Return False
        If InStr(str_email, " ", CompareMethod.Binary) > 0 Then Return False
        If InStr(str_email, ";", CompareMethod.Binary) > 0 Then Return False
        If InStr(str_email, ",", CompareMethod.Binary) > 0 Then Return False
        If InStr(str_email, "<", CompareMethod.Binary) > 0 Or InStr(str_email, ">", CompareMethod.Binary) > 0 Then Return False
        If InStr(str_email, Chr(34), CompareMethod.Binary) > 0 Then Return False

        Return True
    End Function
#End Region

End Module
