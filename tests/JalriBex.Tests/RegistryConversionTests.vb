' The three registry items: backed up to their .dat files, then restored over keys changed since,
' and converted from the 8.3.1 layout.
Public Class RegistryConversionTests

    ''' <summary>
    ''' The arguments are read as name/value pairs; an Integer is stored as DWord and a String as
    ''' String, the kinds SetValue picks from the object's type.
    ''' </summary>
    Private Shared Sub SetValues(ByVal subKey As String, ByVal ParamArray nameValues As Object())
        Using k As Microsoft.Win32.RegistryKey = WizardSandbox.Key(subKey)
            For i As Integer = 0 To nameValues.Length - 1 Step 2
                k.SetValue(CStr(nameValues(i)), nameValues(i + 1))
            Next
        End Using
    End Sub

    ' The value's data (environment names left unexpanded) and kind, or Nothing when absent.
    Private Shared Function Value(ByVal subKey As String, ByVal name As String) As Tuple(Of Object, Microsoft.Win32.RegistryValueKind)
        Using k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(WizardSandbox.KeyBase & "\" & subKey)
            If k Is Nothing Then Return Nothing
            ' Names such as %TEMP% come back unexpanded, so an ExpandString value can be compared
            ' with the text that was stored.
            Dim data As Object = k.GetValue(name, Nothing, Microsoft.Win32.RegistryValueOptions.DoNotExpandEnvironmentNames)
            ' A missing key or missing value both return Nothing, which is what Assert.Null checks
            ' for absence.
            If data Is Nothing Then Return Nothing
            Return Tuple.Create(data, k.GetValueKind(name))
        End Using
    End Function

    <Fact>
    Public Sub RestoredKeys_ReplaceTheCurrentOnesAndAreConvertedFrom831()
        Using box As New WizardSandbox()
            ' The 8.3.1 layout: "BuiltIn" value names, and the obsolete *MS method keys.
            SetValues("IncomingMethods\EmailMS\1", "Old", 1)
            SetValues("IncomingMethods\FolderMS", "Old", 1)
            SetValues("IncomingMethods\PrintingMS", "Old", 1)
            ' MaxID is a DWord here but a string in the outgoing and Mail2Fax keys, so both stored
            ' forms go through the backup and restore.
            SetValues("IncomingMethods\Email", "MaxID", 2)
            ' This covers a DWord, a string with a placeholder, a multi-line body, a locale and a
            ' name without "BuiltIn", so each can be checked after conversion.
            SetValues("IncomingMethods\Email\1\Templates", "IncomingFaxBuiltIn_UseDefault", 0, "IncomingFaxBuiltIn_SubjectOK", "Fax from %CallerID%", "IncomingFaxBuiltIn_Body", "a" & vbCrLf & "b", "IncomingFaxBuiltIn_Locale", "de-DE", "Other", "kept")
            SetValues("IncomingMethods\Email\2\Templates", "IncomingFaxBuiltIn_SubjectOK", "Second")
            SetValues("OutgoingMethods\EmailMS", "Old", 1)
            SetValues("OutgoingMethods\Email", "MaxID", "1")
            SetValues("OutgoingMethods\Email\1\Templates", "OutgoingFaxBuiltIn_UseDefault", 1)
            Using k As Microsoft.Win32.RegistryKey = WizardSandbox.Key("OutgoingMethods\Email\1\Templates")
                ' The ExpandString kind is set directly, to check that the kind survives as well
                ' as the text.
                k.SetValue("OutgoingAudioBuiltIn_Body", "%TEMP%\x", Microsoft.Win32.RegistryValueKind.ExpandString)
            End Using
            SetValues("Mail2Fax\CustomRulesMS", "Old", 1)
            SetValues("Mail2Fax\CustomRules", "MaxID", "1")
            SetValues("Mail2Fax\CustomRules\1\Templates", "OutgoingFaxBuiltIn_SubjectErr", "err", "OutgoingAudioBuiltIn_UseDefault", 0)
            JalriBex.ModuleWizard.params.m_backup.m_location = box.Location
            JalriBex.ModuleWizard.params.m_backup.m_folder = "keys"
            JalriBex.ModuleWizard.params.m_backup.m_save_IncomingMethods = True
            JalriBex.ModuleWizard.params.m_backup.m_save_OutgoingMethods = True
            JalriBex.ModuleWizard.params.m_backup.m_save_Mail2FaxRules = True
            ' Only the three registry items are backed up, into the "keys" folder.
            JalriBex.ModuleWizard.Action_Backup()

            ' Changes made after the backup, which the restore must undo.
            SetValues("IncomingMethods", "Stray", "x")
            SetValues("IncomingMethods\Extra", "Stray", "x")
            SetValues("OutgoingMethods\Email\1\Templates", "OutgoingFaxBuiltIn_UseDefault", 5)
            ' Mail2Fax is deleted with all its subkeys, so its restore must rebuild the key from
            ' the .dat file alone.
            m_Reestr.SHDeleteKey(m_Reestr.HKEY_LOCAL_MACHINE, WizardSandbox.KeyBase & "\Mail2Fax")
            JalriBex.ModuleWizard.params.m_restore.m_folder = Path.Combine(box.Location, "keys")
            JalriBex.ModuleWizard.params.m_restore.m_restore_IncomingMethods = True
            JalriBex.ModuleWizard.params.m_restore.m_restore_OutgoingMethods = True
            JalriBex.ModuleWizard.params.m_restore.m_restore_Mail2FaxRules = True

            JalriBex.ModuleWizard.Action_Restore()

            ' The *MS keys are removed by the conversion, and Extra is removed because the restore
            ' replaces the whole key.
            For Each gone As String In {"IncomingMethods\EmailMS", "IncomingMethods\FolderMS", "IncomingMethods\PrintingMS", "IncomingMethods\Extra", "OutgoingMethods\EmailMS", "Mail2Fax\CustomRulesMS"}
                Assert.False(WizardSandbox.KeyExists(gone), gone)
            Next
            Assert.Null(Value("IncomingMethods", "Stray"))
            Dim templates As String = "IncomingMethods\Email\1\Templates"
            ' The value keeps both its data and its DWord kind under the name without "BuiltIn".
            Assert.Equal(Tuple.Create(Of Object, Microsoft.Win32.RegistryValueKind)(0, Microsoft.Win32.RegistryValueKind.DWord), Value(templates, "IncomingFax_UseDefault"))
            Assert.Equal("Fax from %CallerID%", Value(templates, "IncomingFax_SubjectOK").Item1)
            Assert.Equal("a" & vbCrLf & "b", Value(templates, "IncomingFax_Body").Item1)
            Assert.Equal("de-DE", Value(templates, "IncomingFax_Locale").Item1)
            Assert.Equal("kept", Value(templates, "Other").Item1)
            Assert.Null(Value(templates, "IncomingFaxBuiltIn_SubjectOK"))
            Assert.Equal("Second", Value("IncomingMethods\Email\2\Templates", "IncomingFax_SubjectOK").Item1)
            templates = "OutgoingMethods\Email\1\Templates"
            ' The value is back to 1 after being changed to 5 after the backup, showing the
            ' restored key replaced the current one.
            Assert.Equal(1, Value(templates, "OutgoingFax_UseDefault").Item1)
            Assert.Equal(Tuple.Create(Of Object, Microsoft.Win32.RegistryValueKind)("%TEMP%\x", Microsoft.Win32.RegistryValueKind.ExpandString), Value(templates, "OutgoingAudio_Body"))
            Assert.Null(Value(templates, "OutgoingFaxBuiltIn_UseDefault"))
            templates = "Mail2Fax\CustomRules\1\Templates"
            Assert.Equal("err", Value(templates, "OutgoingFax_SubjectErr").Item1)
            ' The rule comes back from the backup even though the whole Mail2Fax key had been
            ' deleted.
            Assert.Equal(0, Value(templates, "OutgoingAudio_UseDefault").Item1)
            Assert.Null(Value(templates, "OutgoingAudioBuiltIn_UseDefault"))
        End Using
    End Sub

End Class
