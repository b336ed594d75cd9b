' The 8.3.1 -> 9.1.1 file converters and the rules they rest on.
Public Class SettingsConversionTests

    <Fact>
    Public Sub ConvertSettingsIni_CorrectsOldValues()
        ' WizardSandbox supplies a throwaway root with a data folder, and Write creates a file
        ' there from the given lines and returns its path. That path is handed to the converter as
        ' the old file.
        Using box As New WizardSandbox()
            ' Section names in another case, a quoted value and a "\n" value, as old files have them.
            Dim old As String = box.Write("old.ini",
                "; written by 8.3.1", "[options]", "ptty=1", "displayname=""SolmeNex""", "username=4000",
                "ports=rtp:901-1000,udp:7000",
                "sip-listen-udp=udp$10.0.0.5:5070", "sip-listen-tls=tcps$:",
                "sip-proxy=bob@pbx.example;transport=tcps",
                "sip-codecs=G.729, iLBC,G.729,OPUS", "h323-codecs=OPUS",
                "sip-t38-redundancy=2:1,9:3,32767:2,Version: 0", "h323-t38-redundancy=2:9",
                "sip-t38-maxbitrate-out=12000", "sip-t38-maxbitrate-in=9600",
                "h323-numbers=100,abc,100,200", "use-h235=1", "h235-login=555", "h235-password=pw",
                "h323-listen=tcp$*:1720",
                "[RouteOut_BuiltIn]", "PriorityEmail=4", "PriorityFolder=4",
                "[Cover Pages]", "CoverPageNote=Line one\nLine two",
                "[Mail2Fax_BuiltIn]", "EmailAttachments_Ext=pdf, tif;PDF;.t xt;",
                "EmailNotify_Filenames_Fax_Locale=xx-XX", "EmailNotify_Filenames_Audio_Locale=ru-RU",
                "[EMAIL]", "SMTPFromAddress=fax server@example.com", "EmailReceiptsBuiltIn_Enabled=1",
                "EmailReceiptsBuiltIn_EmailTo=boss", "EmailReceiptsBuiltIn_CC=cc@example.com")
            ' The target sits in the sandbox data folder. The H.323 fax inbox path checked below
            ' is expected to be built from this folder.
            Dim ini As String = Path.Combine(box.Data, "settings.ini")
            ' A leftover settings.ini already exists at the target. The Stale check below expects
            ' the converter to replace that file, not to merge into it.
            box.Write("data/settings.ini", "[Stale]", "x=1")

            JalriBex.ModuleUpgradeSettings.ConvertSettingsIni_8_3_1_To_9_1_1(old, ini)

            ' The fallback "(none)" is returned only when a key is absent, so an expected "(none)"
            ' means the converter did not write that key.
            Dim opt As Func(Of String, String) = Function(k) m_INIfiles.ReadIni("Options", k, "(none)", ini)
            Assert.False(m_INIfiles.IniSectionExists("Stale", ini))
            ' The old ptty key is dropped.
            Assert.Equal("(none)", opt("ptty"))
            ' The quotes around the old display name are removed and " Console" is appended.
            Assert.Equal("SolmeNex Console", opt("displayname"))
            ' Worked case: the old RTP range 901-1000 is expected to become 1024-1222, the same
            ' result as the 500/800 row of the RTP theory. The udp entry is expected to be gone.
            Assert.Equal("rtp:1024-1222", opt("ports"))
            ' The host of the UDP listener is kept and its port 5070 becomes 5067.
            Assert.Equal("udp$10.0.0.5:5067", opt("sip-listen-udp"))
            ' No TCP listener is written, although the old file never had one.
            Assert.Equal("(none)", opt("sip-listen-tcp"))
            ' The empty host and port of the old TLS listener are filled as * and 5061.
            Assert.Equal("tcps$*:5061", opt("sip-listen-tls"))
            ' Port 5061 is inserted after the host and before the ";transport" parameter.
            Assert.Equal("bob@pbx.example:5061;transport=tcps", opt("sip-proxy"))
            ' Worked case: "G.729, iLBC,G.729,OPUS" loses the space, the second G.729 and OPUS.
            Assert.Equal("G.729,iLBC", opt("sip-codecs"))
            ' An H.323 list that held only OPUS is expected to come out as the two G.711 entries.
            Assert.Equal("G.711-uLaw-64k,G.711-ALaw-64k", opt("h323-codecs"))
            ' The "Version: 0" entry is expected to be gone and the 9 and 32767 levels kept. The
            ' entry for 2 is expected as 3, not the old 1.
            Assert.Equal("2:3,9:3,32767:2", opt("sip-t38-redundancy"))
            ' Worked case: "2:9" is held to level 5, and the missing 9 and 32767 entries are
            ' filled with 0.
            Assert.Equal("2:5,9:0,32767:0", opt("h323-t38-redundancy"))
            ' An outgoing rate of 12000 is expected as 14400.
            Assert.Equal("14400", opt("sip-t38-maxbitrate-out"))
            ' The H.323 incoming rate is expected to equal the SIP incoming rate, 9600, because
            ' the old file had no H.323 value.
            Assert.Equal("9600", opt("h323-t38-maxbitrate-in"))
            ' Numbers kept once each, then the own number (the user name) and the H.235 login.
            Assert.Equal("100,200,4000,555", opt("h323-numbers"))
            ' The H.323 listener port 1720 becomes 1723.
            Assert.Equal("tcp$*:1723", opt("h323-listen"))
            ' The old file has no H.323 fax inbox key, yet one is expected, pointing at the data
            ' folder's fax subfolder.
            Assert.Equal(Path.Combine(box.Data, "fax"), opt("h323-fax-inboxpath"))
            ' Two old priorities, both 4, plus two keys the old file lacks, become the distinct
            ' values 1 to 4 in a section without the _BuiltIn suffix.
            Assert.Equal({"1", "2", "3", "4"}, Array.ConvertAll(Of String, String)({"PriorityEmail", "PriorityFolder", "PriorityPrinting", "PriorityCustom"}, Function(k) m_INIfiles.ReadIni("RouteOut", k, "", ini)))
            ' A literal "\n" in the cover note is kept as written. ReadIni returns it unchanged,
            ' unlike ReadIniMultiString in the template test.
            Assert.Equal("Line one\nLine two", m_INIfiles.ReadIni("Cover Pages", "CoverPageNote", "", ini))
            ' Worked case: "pdf, tif;PDF;.t xt;" keeps PDF once and TIF, upper-cased and dotted.
            ' The entry with an inner space and the empty tail are dropped.
            Assert.Equal(".PDF;.TIF", m_INIfiles.ReadIni("Mail2Fax", "EmailAttachments_Ext", "", ini))
            ' The unrecognised locale xx-XX is expected to become the current culture's name,
            ' while ru-RU below is kept.
            Assert.Equal(System.Globalization.CultureInfo.CurrentCulture.Name, m_INIfiles.ReadIni("Mail2Fax", "EmailNotify_Filenames_Fax_Locale", "?", ini))
            Assert.Equal("ru-RU", m_INIfiles.ReadIni("Mail2Fax", "EmailNotify_Filenames_Audio_Locale", "", ini))
            ' A sender address containing a space is expected to be blanked, not dropped, since
            ' the "?" fallback is not returned.
            Assert.Equal("", m_INIfiles.ReadIni("Email", "SMTPFromAddress", "?", ini))
            ' "boss" has no at sign, so the receipt recipient is blanked, and the key loses its
            ' BuiltIn part as the section becomes Email.
            Assert.Equal("", m_INIfiles.ReadIni("Email", "EmailReceipts_EmailTo", "?", ini))
            Assert.Equal("cc@example.com", m_INIfiles.ReadIni("Email", "EmailReceipts_CC", "", ini))
            Assert.Equal("1", m_INIfiles.ReadIni("Email", "EmailReceipts_Enabled", "", ini))
        End Using
    End Sub

    <Theory>
    <InlineData(False, "Fax successfully sent to %FaxNumber%.", "Recipient Fax Number: %FaxNumber%\nRecipient Fax ID:")>
    <InlineData(True, "Факс успешно дослан на номер %FaxNumber%.", "Номер факса получателя: %FaxNumber%\nИдентификатор")>
    Public Sub ConvertEmailTemplatesIni_KeepsTheUsersTextsAndFillsTheRestInTheChosenLanguage(ru As Boolean, subject As String, bodyStart As String)
        Using box As New WizardSandbox()
            ' RU_version is module state, so each row sets it before converting and it stays set
            ' after the test. The serial test setting keeps other tests from seeing it midway.
            JalriBex.ModuleAppSettings.RU_version = ru
            ' The old file is written as UTF-16 with a byte order mark, so the Cyrillic subject
            ' survives the round trip.
            Dim old As String = Path.Combine(box.Root, "old.ini")
            File.WriteAllText(old, "[EmailTempl_BuiltIn_IncomingFax]" & vbCrLf & "UseDefault=0" & vbCrLf & "SubjectOK=Новый факс от %CallerID%" & vbCrLf &
                "Body=Line one\nLine two" & vbCrLf & "Locale=ru-RU" & vbCrLf & "[EmailTempl_FaxJobErr]" & vbCrLf & "SubjectErr=""Job failed""" & vbCrLf, System.Text.Encoding.Unicode)
            Dim ini As String = Path.Combine(box.Data, "EmailTemplates.ini")

            JalriBex.ModuleUpgradeSettings.ConvertEmailTemplatesIni_8_3_1_To_9_1_1(old, ini)

            ' FF-FE is the UTF-16 little-endian byte order mark, so the new file must be written
            ' in that encoding too.
            Assert.Equal("FF-FE", BitConverter.ToString(File.ReadAllBytes(ini), 0, 2))
            Assert.Equal("0", m_INIfiles.ReadIni("EmailTempl_IncomingFax", "UseDefault", "", ini))
            Assert.Equal("Новый факс от %CallerID%", m_INIfiles.ReadIni("EmailTempl_IncomingFax", "SubjectOK", "", ini))
            ' ReadIniMultiString turns the stored "\n" back into CRLF. Plain ReadIni would return
            ' the two characters as written.
            Assert.Equal("Line one" & vbCrLf & "Line two", m_INIfiles.ReadIniMultiString("EmailTempl_IncomingFax", "Body", "", ini))
            Assert.Equal("ru-RU", m_INIfiles.ReadIni("EmailTempl_IncomingFax", "Locale", "", ini))
            ' The quotes around the old value are removed.
            Assert.Equal("Job failed", m_INIfiles.ReadIni("EmailTempl_FaxJobErr", "SubjectErr", "", ini))
            ' What the old file lacks comes from the defaults of the chosen language.
            Assert.Equal("1", m_INIfiles.ReadIni("EmailTempl_OutgoingFax", "UseDefault", "", ini))
            ' The subject and body come from the chosen language's defaults, so they change with
            ' the RU_version row.
            Assert.Equal(subject, m_INIfiles.ReadIni("EmailTempl_OutgoingFax", "SubjectOK", "", ini))
            Assert.StartsWith(bodyStart, m_INIfiles.ReadIni("EmailTempl_OutgoingFax", "Body", "", ini))
            ' A section missing from the old file is expected to get the current culture's name as
            ' its locale.
            Assert.Equal(System.Globalization.CultureInfo.CurrentCulture.Name, m_INIfiles.ReadIni("EmailTempl_OutgoingAudio", "Locale", "?", ini))
            ' The old _BuiltIn_ section names do not survive; only the renamed sections exist.
            Assert.False(m_INIfiles.IniSectionExists("EmailTempl_BuiltIn_IncomingFax", ini))
        End Using
    End Sub

    <Fact>
    Public Sub OldFormatDetection_LooksForThe831KeysSectionsAndLanguageFiles()
        Using box As New WizardSandbox()
            ' The Did-Separator key under an upper-case OPTIONS section marks a file as old.
            Assert.True(JalriBex.ModuleUpgradeSettings.IsOldIni_8_3_1(box.Write("a.ini", "[OPTIONS]", "Did-Separator=,")))
            ' A section name with the _BuiltIn suffix marks a file as old, even with nothing in
            ' it.
            Assert.True(JalriBex.ModuleUpgradeSettings.IsOldIni_8_3_1(box.Write("b.ini", "[Route_Custom_BuiltIn]")))
            ' A commented-out ptty line and new-style names leave the file classed as new.
            Assert.False(JalriBex.ModuleUpgradeSettings.IsOldIni_8_3_1(box.Write("c.ini", "[Options]", "displayname=x", "[Route_Custom]", "; ptty=1")))
            ' A missing file yields False instead of an error.
            Assert.False(JalriBex.ModuleUpgradeSettings.IsOldIni_8_3_1(Path.Combine(box.Root, "missing.ini")))
            Assert.True(JalriBex.ModuleUpgradeSettings.IsOldEmailTemplatesIni_8_3_1(box.Write("d.ini", "[EmailTempl_BuiltIn_OutgoingAudio]")))
            Assert.False(JalriBex.ModuleUpgradeSettings.IsOldEmailTemplatesIni_8_3_1(box.Write("e.ini", "[EmailTempl_OutgoingAudio]", "[EmailTempl_FaxJobErr]")))
            ' A language folder holding only T38Backup.ini is new-style. The FVBackup.ini added
            ' next is what makes the tree count as old.
            box.Write("new/ru-RU/T38Backup.ini", "")
            Assert.False(JalriBex.ModuleUpgradeSettings.IsOldLanguageFiles_8_3_1(Path.Combine(box.Root, "new")))
            box.Write("new/de-DE/FVBackup.ini", "")
            Assert.True(JalriBex.ModuleUpgradeSettings.IsOldLanguageFiles_8_3_1(Path.Combine(box.Root, "new")))
        End Using
    End Sub

    <Theory>
    <InlineData(0, 0, 5000, 5198)>
    <InlineData(5001, 5003, 5000, 5002)>
    <InlineData(500, 800, 1024, 1222)>
    <InlineData(70001, 100, 65500, 65530)>
    Public Sub RtpPorts_AreEvenAndInRange(base As Integer, max As Integer, wantBase As Integer, wantMax As Integer)
        ' Both arguments are passed by reference and corrected in place. Worked rows: 0/0 becomes
        ' 5000/5198, odd 5001/5003 drops to 5000/5002, 500 is raised to 1024, and 70001 is held to
        ' 65500/65530.
        JalriBex.ModuleUpgradeSettings.SetRtpIpPorts(base, max)
        Assert.Equal({wantBase, wantMax}, {base, max})
    End Sub

    <Theory>
    <InlineData("2:3,9:1,32767:0", 3, 1, 0, "2:3,9:1,32767:0")>
    <InlineData("2:-4, 9:7,Version: 1", 0, 5, 0, "2:0,9:5,32767:0")>
    <InlineData("", 0, 0, 0, "")>
    Public Sub Redundancy_LevelsAreReadHeldToZeroToFiveAndRebuilt(text As String, ind As Integer, lseg As Integer, hseg As Integer, rebuilt As String)
        ' Positions 1, 2 and 3 select the entries keyed 2, 9 and 32767. In row two, -4 becomes 0,
        ' 7 becomes 5, the missing 32767 becomes 0, and the Version entry is ignored.
        Dim levels As Integer() = {JalriBex.ModuleUpgradeSettings.GetRedundancyValue(text, 1), JalriBex.ModuleUpgradeSettings.GetRedundancyValue(text, 2), JalriBex.ModuleUpgradeSettings.GetRedundancyValue(text, 3)}
        Assert.Equal({ind, lseg, hseg}, levels)
        ' Rebuilding from three zeros gives an empty string, as the empty row shows, not
        ' "2:0,9:0,32767:0".
        Assert.Equal(rebuilt, JalriBex.ModuleUpgradeSettings.RedundancyAsStr(ind.ToString(), lseg.ToString(), hseg.ToString()))
    End Sub

    <Theory>
    <InlineData("pdf, tif;PDF", ".PDF;.TIF", True)>
    <InlineData("TIF;.TIFF;tif", ".TIF;.TIFF", True)>
    <InlineData(".TIF;.PDF", ".TIF;.PDF", False)>
    <InlineData(".pdf,.TIF", ".PDF;.TIF", True)>
    <InlineData(";; ;.T XT", "", True)>
    Public Sub FileExtensions_AreUpperCaseDottedAndUnique(text As String, want As String, changed As Boolean)
        ' The text is passed by reference and rewritten, and the result tells whether it changed.
        ' For example, "TIF;.TIFF;tif" gains dots and loses the second TIF.
        Assert.Equal(changed, JalriBex.ModuleUpgradeSettings.Correct_FileExtensions(text))
        ' On rows marked unchanged, the input must already be in the final upper-case, dotted,
        ' semicolon form.
        Assert.Equal(If(changed, want, text), text)
    End Sub

    <Theory>
    <InlineData("fax@example.com", True)>
    <InlineData("@", True)>
    <InlineData("", False)>
    <InlineData("a@b@c", False)>
    <InlineData("a b@c", False)>
    <InlineData("a;b@c", False)>
    <InlineData("a,b@c", False)>
    <InlineData("<a@b>", False)>
    <InlineData("""a""@b", False)>
    Public Sub EmailAddress_NeedsOneAtSignAndNoSeparators(address As String, valid As Boolean)
        ' The "@" row passes, so no local or domain part is required. Only a single at sign is
        ' needed, with no space, semicolon, comma, angle bracket or double quote.
        Assert.Equal(valid, JalriBex.ModuleUpgradeSettings.IsValidEmailAddress(address))
    End Sub

End Class
