Partial Module ModuleUpgradeSettings

    ''' <summary>
    ''' Builds the current settings file key by key from the old one, checking and correcting each
    ''' value on the way. Keys not handled here are dropped. Several later steps read back values
    ''' already written to path_IniFile, so the order of the sections matters. InitStart adds
    ''' General/InitStart=1 and SetSp adds Fax/FaxSffMode=1; neither key is written when its flag is
    ''' False. The target file is deleted first and any failure is ignored, so if the delete fails,
    ''' keys left from an earlier run are not cleared and are mixed with the new ones.
    ''' </summary>
    Public Sub ConvertSettingsIni_8_3_1_To_9_1_1(ByVal path_IniFile_old As String, _
                                                 ByVal path_IniFile As String, _
                                                 Optional ByVal InitStart As Boolean = False, _
                                                 Optional ByVal SetSp As Boolean = False)

        'delete if exists
        Try
            ' File.Delete raises no error when the file is absent, so the empty Catch is reached
            ' only for failures such as a locked file, missing rights or an invalid path. After
            ' this point every key is added to path_IniFile by its own write call, so the new file
            ' is built up one key at a time.
            System.IO.File.Delete(path_IniFile)
        Catch
        End Try


        ' Scratch string reused for unrelated values: the display name, the rebuilt RTP ports
        ' entry and the rebuilt H.323 listen entry. Each use assigns it before reading it, so no
        ' value carries over from one section into the next.
        Dim txt As String
        ' Set in the gatekeeper section from the old no-gatekeeper and require-gatekeeper keys and
        ' passed to Correct_h323_numbers later, so the gatekeeper block must run before that call.
        Dim gk_mode As H323GKmode

        ' Shared counter for the sip-register and route scans and for the two loops that write the
        ' kept entries. Each scan sets it back to 1 before it starts, so the value left by an
        ' earlier loop does not matter.
        Dim i As Integer


        'General -----------------------------------------------------------------------------------
        'Options -----------------------------------------------------------------------------------
        '--------------------------------------------------------------------------------------------
        txt = m_INIfiles.ReadIni("Options", "displayname", "SolmeNex", path_IniFile_old)
        ' An empty display name, or the old default one, is replaced with the current default.
        If Len(txt) = 0 Or txt = "SolmeNex" Then txt = "SolmeNex Console"
        ' Written every time. When the old file has no displayname key, ReadIni returns the old
        ' default, which the line above replaces, so in that case the new file gets the current
        ' default.
        m_INIfiles.WritePrivateProfileString("Options", "displayname", txt, path_IniFile)

        '-----------------------------------------------------------------------------
        Dim user_name As String
        ' Holds one sip-registerN value at a time during the register scan below. Only entries
        ' that pass the checks there are copied into arr_sip_register.
        Dim sip_register As String
        Dim sip_username As String

        ' Kept in a variable, not only written, because Correct_h323_numbers receives it near the
        ' end of the Options section together with h323id, the gatekeeper mode and the H.235
        ' settings.
        user_name = m_INIfiles.ReadIni("Options", "username", "SolmeNex", path_IniFile_old)
        ' An empty value falls back to the same default as a missing key, so the username key is
        ' never written empty.
        If Len(user_name) = 0 Then user_name = "SolmeNex"
        m_INIfiles.WritePrivateProfileString("Options", "username", user_name, path_IniFile)

        '-----------------------------------------------------------------------------
        Dim tmp As String

        ' For flag keys only the presence of the key in the old file counts. Any value there, even
        ' "0", is written as "1", and a missing key stays missing.
        If m_INIfiles.IniKeyExists("Options", "no-sip", path_IniFile_old) = True Then
            m_INIfiles.WritePrivateProfileString("Options", "no-sip", "1", path_IniFile)
        End If

        If m_INIfiles.IniKeyExists("Options", "no-h323", path_IniFile_old) = True Then
            m_INIfiles.WritePrivateProfileString("Options", "no-h323", "1", path_IniFile)
        End If

        ' no-capi is carried over like the other flags, but nothing below reads it back. The CAPI
        ' codec, fax and inbox keys are written whether or not this flag is present.
        If m_INIfiles.IniKeyExists("Options", "no-capi", path_IniFile_old) = True Then
            m_INIfiles.WritePrivateProfileString("Options", "no-capi", "1", path_IniFile)
        End If

        '------------------------------------------------------------------
        Dim RTP_ports As String
        Dim RTP_IpFrom As Integer
        Dim RTP_IpTo As Integer
        ' Holds only the part of the old ports value that follows "rtp:", and after the comma
        ' split below only the text up to the first comma.
        Dim rtp_ports_value As String

        ' The default "" sends a missing key to the Else branch, so a missing key and a value
        ' without an "rtp:" part end with the same 5000-5998 range.
        RTP_ports = m_INIfiles.ReadIni("Options", "ports", "", path_IniFile_old)
        ' InStr with CompareMethod.Binary is case-sensitive, so an entry written as "RTP:" is not
        ' recognised and the default range is used instead.
        If InStr(RTP_ports, "rtp:", CompareMethod.Binary) > 0 Then
            ' Takes the text after "rtp:". Example: "rtp:5000-5998" has length 13 and InStr 1, so
            ' Right keeps 13 - 1 - 3 = 9 characters, "5000-5998". Anything after the first comma
            ' is cut off below.
            rtp_ports_value = Right(RTP_ports, Len(RTP_ports) - InStr(RTP_ports, "rtp:", CompareMethod.Binary) - 3)
            ' The count also works when "rtp:" is not at the start: "x,rtp:10-20" has length 11
            ' and InStr 3, so Right keeps 11 - 3 - 3 = 5 characters, "10-20". An entry with
            ' nothing after the tag, just "rtp:", keeps 0 characters and gives an empty string.
            If InStr(rtp_ports_value, ",", CompareMethod.Binary) > 0 Then
                rtp_ports_value = Split(rtp_ports_value, ",")(0)
            End If

            ' Only the first two dash-separated parts are read. Example: "5000-5998-6000" splits
            ' into three pieces and gives 5000 and 5998. The third piece is ignored.
            If InStr(rtp_ports_value, "-", CompareMethod.Binary) > 0 Then
                ' Each port is cut to at most 5 characters before Val, so a long or non-numeric
                ' value can't overflow Integer. Text that does not start with digits gives 0.
                RTP_IpFrom = Val(Microsoft.VisualBasic.Left(Trim(Split(rtp_ports_value, "-")(0)), 5))
                ' Example: "5000-" has an empty second piece, and Val("") is 0, so RTP_IpTo starts
                ' at 0 and is left for SetRtpIpPorts to adjust. Spaces around each number are
                ' trimmed before the five-character cut.
                RTP_IpTo = Val(Microsoft.VisualBasic.Left(Trim(Split(rtp_ports_value, "-")(1)), 5))
            Else
                ' Example: "7000" gives 7000 as the lower bound. An empty value, as left by "rtp:"
                ' alone, gives 0 here as well, so both bounds reach SetRtpIpPorts as 0.
                RTP_IpFrom = Val(Microsoft.VisualBasic.Left(Trim(rtp_ports_value), 5))
                ' A single port leaves the upper bound at 0. SetRtpIpPorts, which takes both by
                ' reference, is relied on to turn the pair into a valid range before it is
                ' written.
                RTP_IpTo = 0
            End If
        Else
            ' With no "rtp:" entry in the old file, the range defaults to 5000-5998.
            RTP_IpFrom = 5000
            ' These defaults still go through SetRtpIpPorts below, in the same way as parsed
            ' values.
            RTP_IpTo = 5998
        End If

        'correct values
        SetRtpIpPorts(RTP_IpFrom, RTP_IpTo)

        ' Always written as "rtp:from-to" with the values as corrected by SetRtpIpPorts.
        txt = "rtp:" + RTP_IpFrom.ToString + "-" + RTP_IpTo.ToString
        ' Only the rtp part survives. Other text in the old ports value, before "rtp:" or after
        ' the first comma, is not carried over. Example: old "rtp:6000-6100" is written back as
        ' "rtp:6000-6100" if SetRtpIpPorts leaves the pair unchanged.
        m_INIfiles.WritePrivateProfileString("Options", "ports", txt, path_IniFile)

        '------------------------------------------------------------------
        Dim stun_server As String

        stun_server = m_INIfiles.ReadIni("Options", "stun", "", path_IniFile_old)
        If Len(stun_server) > 0 Then
            ' The STUN server is copied verbatim, without checks, and only when it is non-empty.
            ' An empty key in the old file leaves no key in the new one.
            m_INIfiles.WritePrivateProfileString("Options", "stun", stun_server, path_IniFile)
        End If

        '-----------------------------------------------------------------------------
        sip_username = m_INIfiles.ReadIni("Options", "sip-username", "", path_IniFile_old)
        If Len(sip_username) > 0 Then
            ' Copied verbatim when non-empty, like the STUN server. No trimming or length check is
            ' made.
            m_INIfiles.WritePrivateProfileString("Options", "sip-username", sip_username, path_IniFile)
        End If

        '------------------------------------------------------------------
        Dim listen_udp_val As String
        Dim listen_udp As String
        Dim udps_address As String
        Dim udps_port As Integer
        ' Each of the three enable flags records whether its listener tag was found. Together they
        ' decide, after the TLS block, whether the UDP fallback listener has to be written.
        Dim enable_udp_server As Boolean

        listen_udp = m_INIfiles.ReadIni("Options", "sip-listen-udp", "", path_IniFile_old)
        ' Case-sensitive search for the "udp$" tag. A value without it, including a missing key,
        ' takes the Else branch, and no UDP listener key is written here.
        If InStr(listen_udp, "udp$", CompareMethod.Binary) > 0 Then
            enable_udp_server = True

            ' Strips everything up to and including "udp$". Example: "udp$*:5060" has length 10
            ' and InStr 1, so 10 - 1 - 3 = 6 characters remain, "*:5060".
            listen_udp_val = Right(listen_udp, Len(listen_udp) - InStr(listen_udp, "udp$", CompareMethod.Binary) - 3)
            ' Address and port are split at the first colon. Example: "udp$host:5062" leaves
            ' "host:5062", which gives address "host" and port 5062. A third colon-separated part
            ' is ignored.
            If InStr(listen_udp_val, ":", CompareMethod.Binary) > 0 Then
                udps_address = Trim(Split(listen_udp_val, ":")(0))
                ' Only the part between the first and second colon is used as the port, cut to 5
                ' characters before Val. A missing or non-numeric port gives 0, which is replaced
                ' below.
                udps_port = Val(Microsoft.VisualBasic.Left(Trim(Split(listen_udp_val, ":")(1)), 5))
            Else
                ' With no colon, the rest is all address and the port is 5060. Example: "udp$*"
                ' leaves "*", so the result is "udp$*:5060". "udp$" alone leaves "", which the
                ' next line turns into "*".
                udps_address = Trim(listen_udp_val)
                udps_port = 5060
            End If

            ' Example: "udp$:5080" gives an empty address and port 5080, written as "udp$*:5080".
            If udps_address = "" Then udps_address = "*"
            If udps_port = 0 Then udps_port = 5060 'Asterisk
            ' An old port of 5070 is moved to 5067.
            If udps_port = 5070 Then udps_port = 5067 'Zoiper

            ' The entry is rebuilt from its parts, so any text before the tag in the old value is
            ' dropped. Example: "x udp$*:5070" becomes "udp$*:5067" after the port remapping
            ' above.
            listen_udp = "udp$" + udps_address + ":" + udps_port.ToString
        Else
            ' No UDP tag means this listener counts as disabled. The address and port are set to
            ' the defaults, and listen_udp is emptied so that no key is written below.
            enable_udp_server = False
            udps_address = "*"
            udps_port = 5060
            listen_udp = ""
        End If

        ' A SIP listener key is written only when the old file had a "udp$" entry. The enable
        ' flags decide the fallback below.
        If listen_udp <> "" Then
            m_INIfiles.WritePrivateProfileString("Options", "sip-listen-udp", listen_udp, path_IniFile)
        End If

        '------------------------------------------------------------------
        Dim listen_tcp_val As String
        ' The TCP listener is handled like the UDP one: the same colon split, the same
        ' five-character port cut, the same default of 5060 and the same replacement of 0 and
        ' 5070.
        Dim listen_tcp As String
        Dim tcps_address As String
        Dim tcps_port As Integer
        Dim enable_tcp_server As Boolean

        listen_tcp = m_INIfiles.ReadIni("Options", "sip-listen-tcp", "", path_IniFile_old)
        ' A value beginning with "tcps$" does not contain "tcp$", because an "s" sits between
        ' "tcp" and "$". Such a value is therefore not taken as a TCP listener here.
        If InStr(listen_tcp, "tcp$", CompareMethod.Binary) > 0 Then
            enable_tcp_server = True

            ' Same length arithmetic as for UDP, because "tcp$" is also four characters.
            ' "tcp$*:5060" has length 10 and InStr 1, which leaves 6 characters, "*:5060".
            listen_tcp_val = Right(listen_tcp, Len(listen_tcp) - InStr(listen_tcp, "tcp$", CompareMethod.Binary) - 3)
            If InStr(listen_tcp_val, ":", CompareMethod.Binary) > 0 Then
                tcps_address = Trim(Split(listen_tcp_val, ":")(0))
                ' Example: "tcp$host:abc" gives Val("abc") = 0, which the check below turns into
                ' 5060.
                tcps_port = Val(Microsoft.VisualBasic.Left(Trim(Split(listen_tcp_val, ":")(1)), 5))
            Else
                tcps_address = Trim(listen_tcp_val)
                tcps_port = 5060
            End If

            If tcps_address = "" Then tcps_address = "*"
            If tcps_port = 0 Then tcps_port = 5060 'Asterisk
            If tcps_port = 5070 Then tcps_port = 5067 'Zoiper

            ' Rebuilt as "tcp$" + address + ":" + port. Example: "tcp$:5070" becomes "tcp$*:5067".
            listen_tcp = "tcp$" + tcps_address + ":" + tcps_port.ToString
        Else
            enable_tcp_server = False
            tcps_address = "*"
            tcps_port = 5060
            listen_tcp = ""
        End If

        If listen_tcp <> "" Then
            ' Written only when a "tcp$" tag was found. Otherwise the new file has no TCP listener
            ' key.
            m_INIfiles.WritePrivateProfileString("Options", "sip-listen-tcp", listen_tcp, path_IniFile)
        End If

        '------------------------------------------------------------------
        Dim listen_tls_val As String
        Dim listen_tls As String
        Dim tlss_address As String
        Dim tlss_port As Integer
        ' TLS uses its own five-character tag, "tcps$", and 5061 as its default port.
        Dim enable_tls_server As Boolean

        listen_tls = m_INIfiles.ReadIni("Options", "sip-listen-tls", "", path_IniFile_old)
        ' Case-sensitive, like the UDP and TCP checks, so the tag must be written exactly as
        ' "tcps$".
        If InStr(listen_tls, "tcps$", CompareMethod.Binary) > 0 Then
            enable_tls_server = True

            ' "tcps$" is five characters long, so 4 is subtracted here instead of 3. Example:
            ' "tcps$*:5061" has length 11, giving 11 - 1 - 4 = 6, "*:5061".
            listen_tls_val = Right(listen_tls, Len(listen_tls) - InStr(listen_tls, "tcps$", CompareMethod.Binary) - 4)
            If InStr(listen_tls_val, ":", CompareMethod.Binary) > 0 Then
                tlss_address = Trim(Split(listen_tls_val, ":")(0))
                ' Example: "tcps$host:5062" leaves "host:5062", which gives address "host" and
                ' port 5062.
                tlss_port = Val(Microsoft.VisualBasic.Left(Trim(Split(listen_tls_val, ":")(1)), 5))
            Else
                tlss_address = Trim(listen_tls_val)
                ' With no colon, the whole rest is the address and the port defaults to 5061.
                tlss_port = 5061
            End If

            If tlss_address = "" Then tlss_address = "*"
            ' Unlike UDP and TCP, no other port number is remapped here. 5070, or any other
            ' non-zero port, is kept as read.
            If tlss_port = 0 Then tlss_port = 5061

            ' Example: "tcps$:0" gives address "*" and port 5061, which is written as
            ' "tcps$*:5061".
            listen_tls = "tcps$" + tlss_address + ":" + tlss_port.ToString
        Else
            enable_tls_server = False
            tlss_address = "*"
            tlss_port = 5061
            listen_tls = ""
        End If

        If listen_tls <> "" Then
            ' Written only when the old file had a "tcps$" entry.
            m_INIfiles.WritePrivateProfileString("Options", "sip-listen-tls", listen_tls, path_IniFile)
        End If

        '------------------------------------------------------------------
        If enable_udp_server = False And enable_tcp_server = False And enable_tls_server = False Then
            ' Reached only when none of the three listener tags was found. UDP on all addresses at
            ' port 5060 is then written, so the new file always holds at least one SIP listener.
            ' Example: if the old file's only listener key is sip-listen-tcp with an empty value,
            ' the new file gets sip-listen-udp=udp$*:5060 and no TCP key.
            enable_udp_server = True
            udps_address = "*"
            udps_port = 5060
            ' This literal is the same string the UDP block would build from address "*" and port
            ' 5060.
            m_INIfiles.WritePrivateProfileString("Options", "sip-listen-udp", "udp$*:5060", path_IniFile)
        End If

        '------------------------------------------------------------------
        Dim sip_proxy As String
        Dim proxy_transport As String
        Dim proxy_username_password As String
        Dim proxy_host_port As String
        Dim proxy_username As String
        Dim proxy_password As String
        Dim proxy_host As String
        ' The old sip-proxy value is taken apart into transport, user name, password, host and
        ' port. These parts are then rebuilt below in a fixed order.
        Dim proxy_port As String

        If m_INIfiles.IniKeyExists("Options", "sip-use-proxy", path_IniFile_old) = True Then
            ' Copied as a presence flag only. It does not depend on whether a proxy address
            ' survives the checks below, so this flag can be written even when no sip-proxy key
            ' is.
            m_INIfiles.WritePrivateProfileString("Options", "sip-use-proxy", "1", path_IniFile)
        End If

        ' Trimmed before the empty test. A value of only spaces therefore counts as no proxy and
        ' takes the Else branch, with UDP and empty parts.
        sip_proxy = Trim(m_INIfiles.ReadIni("Options", "sip-proxy", "", path_IniFile_old))
        If Len(sip_proxy) > 0 Then
            ' tmp is the working copy. The transport suffix is cut out of it first, and what is
            ' left is then split at "@" and at ":".
            tmp = sip_proxy
            ' ";transport=tcp" is a prefix of ";transport=tcps", so the TLS form must be tested
            ' first. Otherwise a TLS proxy would be read as TCP and a stray "s" would stay in the
            ' host part.
            If InStr(tmp, ";transport=tcps", CompareMethod.Binary) > 0 Then
                proxy_transport = "TLS"
                ' Replace removes every occurrence of the suffix, not only the first one.
                tmp = Replace(tmp, ";transport=tcps", "", , , CompareMethod.Binary)
            ElseIf InStr(tmp, ";transport=tcp", CompareMethod.Binary) > 0 Then
                proxy_transport = "TCP"
                tmp = Replace(tmp, ";transport=tcp", "", , , CompareMethod.Binary)
            Else
                ' With no recognised suffix the transport is UDP, and the string is left
                ' unchanged.
                proxy_transport = "UDP"
            End If

            ' Without "@" the whole value is taken as host[:port] with no credentials.
            If InStr(tmp, "@", CompareMethod.Binary) > 0 Then
                proxy_username_password = Trim(Split(tmp, "@")(0))
                ' The split at "@" uses only the first two pieces. Example: "user:pw@pbx:5080"
                ' gives "user:pw" and "pbx:5080".
                proxy_host_port = Trim(Split(tmp, "@")(1))
            Else
                proxy_username_password = ""
                proxy_host_port = Trim(tmp)
            End If

            If Len(proxy_username_password) > 0 Then
                If InStr(proxy_username_password, ":", CompareMethod.Binary) > 0 Then
                    proxy_username = Trim(Split(proxy_username_password, ":")(0))
                    ' The user name is the text before the first colon and the password the piece
                    ' after it. Example: "user:pw" gives user "user" and password "pw".
                    proxy_password = Trim(Split(proxy_username_password, ":")(1))
                Else
                    ' Example: in "user@pbx" the part before "@" has no colon, so all of it is the
                    ' user name and the password is empty.
                    proxy_username = Trim(proxy_username_password)
                    proxy_password = ""
                End If
            Else
                proxy_username = ""
                proxy_password = ""
            End If

            If Len(proxy_host_port) > 0 Then
                If InStr(proxy_host_port, ":", CompareMethod.Binary) > 0 Then
                    ' The host is the text before the first colon. Example: "pbx:5080" gives host
                    ' "pbx".
                    proxy_host = Trim(Split(proxy_host_port, ":")(0))
                    ' Val reads the leading digits of the port part. The transport suffix was
                    ' already removed above, so "pbx:5080" gives 5080. A port of 0 or a
                    ' non-numeric one is dropped so that no explicit port is written.
                    proxy_port = Microsoft.VisualBasic.Left(Val(Split(proxy_host_port, ":")(1)).ToString, 5)
                    If proxy_port = "0" Then proxy_port = ""
                Else
                    ' No colon means the whole part is the host and no port is set, so UDP and TCP
                    ' proxies stay without an explicit port.
                    proxy_host = Trim(proxy_host_port)
                    proxy_port = ""
                End If

                ' A TLS proxy without an explicit port gets 5061. UDP and TCP stay without a port.
                If proxy_port = "" And proxy_transport = "TLS" Then
                    ' Example: old "pbx;transport=tcps" has no port, so it is rebuilt as
                    ' "pbx:5061;transport=tcps".
                    proxy_port = "5061"
                End If
            Else
                ' An "@" with nothing after it leaves the host empty. No sip-proxy key is then
                ' written below, even though the old value was not empty.
                proxy_host = ""
                proxy_port = ""
            End If
        Else
            proxy_host = ""
            proxy_port = ""
            proxy_username = ""
            proxy_password = ""
            ' These are the values used when the old key is empty or missing. With an empty host,
            ' the rebuild below writes nothing.
            proxy_transport = "UDP"
        End If

        'Correct: sip_proxy
        sip_proxy = proxy_host
        ' Rebuilt in the order host, port, transport suffix, with the credentials put in front.
        ' Example: old "user:pw@pbx:5080;transport=tcp" gives TCP, host "pbx", port "5080", user
        ' "user" and password "pw", and is written back unchanged. A suffix placed anywhere in the
        ' old value ends up after host and port.
        If sip_proxy <> "" Then
            If proxy_port <> "" Then
                sip_proxy = sip_proxy + ":" + proxy_port
            End If
            If proxy_transport = "TLS" Then
                sip_proxy = sip_proxy + ";transport=tcps"
            ElseIf proxy_transport = "TCP" Then
                sip_proxy = sip_proxy + ";transport=tcp"
            End If

            ' Credentials need a user name. Example: ":pw@pbx" gives an empty user and password
            ' "pw", so only "pbx" is written and the password is not carried over.
            If proxy_username <> "" And proxy_password <> "" Then
                sip_proxy = proxy_username + ":" + proxy_password + "@" + sip_proxy
            ElseIf proxy_username <> "" Then
                sip_proxy = proxy_username + "@" + sip_proxy
            End If

            m_INIfiles.WritePrivateProfileString("Options", "sip-proxy", sip_proxy, path_IniFile)
        End If

        '-----------------------------------------------------------------------------
        Dim sip_useragent As String
        Dim sip_vendor As String

        sip_vendor = Trim(m_INIfiles.ReadIni("Options", "sip-vendor", "SolmeNex Software", path_IniFile_old))
        ' The ReadIni default covers a missing key. This line also covers a key that is present
        ' but holds nothing or only spaces, since the value was trimmed.
        If sip_vendor = "" Then sip_vendor = "SolmeNex Software"
        m_INIfiles.WritePrivateProfileString("Options", "sip-vendor", sip_vendor, path_IniFile)

        sip_useragent = Trim(m_INIfiles.ReadIni("Options", "sip-useragent", "SolmeNex", path_IniFile_old))
        ' Empty values and the two old built-in user agent strings are replaced with the current
        ' default. Any other custom value is kept.
        If sip_useragent = "" Or sip_useragent = "SolmeNex" Or sip_useragent = "SolmeNex_Trial www.faxline-trial.example" Then sip_useragent = "SolmeNex Console"
        ' Written every time, so the new file always has a user agent, whether it is a kept custom
        ' one or the current default.
        m_INIfiles.WritePrivateProfileString("Options", "sip-useragent", sip_useragent, path_IniFile)

        '-----------------------------------------------------------------------------
        Dim t38max_out As Integer
        Dim t38max_in As Integer
        ' t38max_out and t38max_in are reused further down for the G.711 fax bitrates.
        ' t38Redundancy holds only the SIP T.38 redundancy.
        Dim t38Redundancy As String

        t38Redundancy = m_INIfiles.ReadIni("Options", "sip-t38-redundancy", "", path_IniFile_old)
        ' Correct_Redundancy may change the value or empty it. The key is written only when
        ' something is left.
        Correct_Redundancy(t38Redundancy)
        If Len(t38Redundancy) > 0 Then
            m_INIfiles.WritePrivateProfileString("Options", "sip-t38-redundancy", t38Redundancy, path_IniFile)
        End If

        '---
        If m_INIfiles.IniKeyExists("Options", "sip-t38-ecm-out", path_IniFile_old) = True Then
            ' This flag, like the other ECM and bitrate keys of this block, is read back later
            ' from path_IniFile to set the matching H.323 keys, so it must be written before that
            ' block runs.
            m_INIfiles.WritePrivateProfileString("Options", "sip-t38-ecm-out", "1", path_IniFile)
        End If

        If m_INIfiles.IniKeyExists("Options", "sip-t38-ecm-in", path_IniFile_old) = True Then
            m_INIfiles.WritePrivateProfileString("Options", "sip-t38-ecm-in", "1", path_IniFile)
        End If

        ' GetPrivateProfileInt returns the default 14400 when the key is missing. Example: 12000
        ' is not in the accepted list and becomes 14400.
        t38max_out = m_INIfiles.GetPrivateProfileInt("Options", "sip-t38-maxbitrate-out", 14400, path_IniFile_old)
        ' Only 14400, 9600 and 4800 are accepted. Any other value, and a missing key, gives 14400.
        If t38max_out <> 14400 And t38max_out <> 9600 And t38max_out <> 4800 Then
            t38max_out = 14400
        End If
        ' The corrected value is read back from path_IniFile later for h323-t38-maxbitrate-out, so
        ' the H.323 key depends on this write coming first.
        m_INIfiles.WritePrivateProfileString("Options", "sip-t38-maxbitrate-out", t38max_out.ToString, path_IniFile)

        t38max_in = m_INIfiles.GetPrivateProfileInt("Options", "sip-t38-maxbitrate-in", 14400, path_IniFile_old)
        If t38max_in <> 14400 And t38max_in <> 9600 And t38max_in <> 4800 Then
            t38max_in = 14400
        End If
        ' Read back from the new file later for h323-t38-maxbitrate-in.
        m_INIfiles.WritePrivateProfileString("Options", "sip-t38-maxbitrate-in", t38max_in.ToString, path_IniFile)

        '---
        If m_INIfiles.IniKeyExists("Options", "sip-g711fax-ecm-out", path_IniFile_old) = True Then
            ' The G.711 fax ECM flags written here are read back from the new file for both the
            ' H.323 and the CAPI G.711 fax flags further down.
            m_INIfiles.WritePrivateProfileString("Options", "sip-g711fax-ecm-out", "1", path_IniFile)
        End If

        If m_INIfiles.IniKeyExists("Options", "sip-g711fax-ecm-in", path_IniFile_old) = True Then
            m_INIfiles.WritePrivateProfileString("Options", "sip-g711fax-ecm-in", "1", path_IniFile)
        End If

        ' t38max_out and t38max_in are reused here for the G.711 fax bitrates, with the same
        ' allowed values.
        t38max_out = m_INIfiles.GetPrivateProfileInt("Options", "sip-g711fax-maxbitrate-out", 14400, path_IniFile_old)
        If t38max_out <> 14400 And t38max_out <> 9600 And t38max_out <> 4800 Then
            t38max_out = 14400
        End If
        ' Read back from path_IniFile later for h323-g711fax-maxbitrate-out and
        ' capi-g711fax-maxbitrate-out.
        m_INIfiles.WritePrivateProfileString("Options", "sip-g711fax-maxbitrate-out", t38max_out.ToString, path_IniFile)

        t38max_in = m_INIfiles.GetPrivateProfileInt("Options", "sip-g711fax-maxbitrate-in", 14400, path_IniFile_old)
        If t38max_in <> 14400 And t38max_in <> 9600 And t38max_in <> 4800 Then
            t38max_in = 14400
        End If
        ' Read back later for the H.323 and CAPI G.711 incoming bitrates.
        m_INIfiles.WritePrivateProfileString("Options", "sip-g711fax-maxbitrate-in", t38max_in.ToString, path_IniFile)

        '---
        Dim faxid As String
        Dim faxheader As String

        faxid = m_INIfiles.ReadIni("Options", "sip-fax-faxid", "", path_IniFile_old)
        ' The fax ID is cut to 20 characters and the header to 50. These cut values are reused
        ' below for the H.323, CAPI and CAPI G.711 fax keys.
        If Len(faxid) > 20 Then faxid = Microsoft.VisualBasic.Left(faxid, 20)
        ' Example: a 25-character ID is cut to its first 20 characters. An empty ID writes no
        ' sip-fax-faxid key, and the H.323, CAPI and CAPI G.711 fax ID keys below are skipped as
        ' well.
        If Len(faxid) > 0 Then
            m_INIfiles.WritePrivateProfileString("Options", "sip-fax-faxid", faxid, path_IniFile)
        End If

        faxheader = m_INIfiles.ReadIni("Options", "sip-fax-faxheader", "", path_IniFile_old)
        If Len(faxheader) > 50 Then faxheader = Microsoft.VisualBasic.Left(faxheader, 50)
        If Len(faxheader) > 0 Then
            ' Same rule as for the fax ID, with a limit of 50. An empty header writes no SIP,
            ' H.323, CAPI or CAPI G.711 header key.
            m_INIfiles.WritePrivateProfileString("Options", "sip-fax-faxheader", faxheader, path_IniFile)
        End If

        ' The inbox path is always reset to the "fax" folder under path_AppData, whatever the old
        ' file held. The same goes for the other inbox, send and audio paths below.
        m_INIfiles.WritePrivateProfileString("Options", "sip-fax-inboxpath", System.IO.Path.Combine(path_AppData, "fax"), path_IniFile)

        '----------------------------------------------------------------------------------------------
        Dim sip_codecs As String

        ' Trimmed before Correct_Codecs sees it. The H.323 codec list below is read from its own
        ' key and corrected the same way.
        sip_codecs = Trim(m_INIfiles.ReadIni("Options", "sip-codecs", "", path_IniFile_old))
        ' Unlike redundancy, codecs are written even when Correct_Codecs leaves an empty string.
        Correct_Codecs(sip_codecs)
        m_INIfiles.WritePrivateProfileString("Options", "sip-codecs", sip_codecs, path_IniFile)

        If m_INIfiles.IniKeyExists("Options", "sip-codecs-in", path_IniFile_old) = True Then
            m_INIfiles.WritePrivateProfileString("Options", "sip-codecs-in", "1", path_IniFile)
        End If

        '-----------------------------------------------------------------------------
        Dim arr_sip_register() As String
        ' Index 0 is an unused placeholder, so UBound equals the number of entries kept and entry
        ' i is written as sip-register<i>.
        ReDim arr_sip_register(0)

        ' The scan starts at sip-register1 and tries the keys in numeric order until the first
        ' missing one.
        i = 1
        Do
            ' Trimmed, so a value of only spaces is treated like an empty one: it is skipped if
            ' the key exists, and the scan goes on.
            sip_register = Trim(m_INIfiles.ReadIni("Options", "sip-register" + i.ToString, "", path_IniFile_old))
            ' An empty but present key is skipped and the scan goes on. The loop stops at the
            ' first index whose key is missing altogether.
            If Len(sip_register) = 0 Then
                ' Example: with sip-register1, an empty sip-register2 and sip-register4 but no
                ' sip-register3, the scan stops at 3, so sip-register4 is never read.
                If m_INIfiles.IniKeyExists("Options", "sip-register" + i.ToString, path_IniFile_old) = False Then
                    Exit Do
                End If
            Else
                ' An entry is kept only if it has an "@" with at least one character before the
                ' first comma after it, and ChNum gives 5, 6 or 7 for ",". Other entries are
                ' dropped.
                If InStr(sip_register, "@", CompareMethod.Binary) > 0 And InStr(sip_register, ",", CompareMethod.Binary) > InStr(sip_register, "@", CompareMethod.Binary) + 1 Then
                    If m_MyFunctions.ChNum(sip_register, ",") = 5 Or m_MyFunctions.ChNum(sip_register, ",") = 6 Or m_MyFunctions.ChNum(sip_register, ",") = 7 Then
                        ' Grows the array by one slot and stores the entry in the new last slot.
                        ' This keeps the rule that UBound equals the number of kept entries.
                        ReDim Preserve arr_sip_register(UBound(arr_sip_register) + 1)
                        arr_sip_register(UBound(arr_sip_register)) = sip_register

                    End If
                End If
            End If
            i += 1
        Loop

        ' Kept entries are renumbered without gaps. Example: valid 1, invalid 2, valid 3 are
        ' written as sip-register1 and sip-register2.
        If UBound(arr_sip_register) > 0 Then
            For i = 1 To UBound(arr_sip_register)
                ' Each kept entry is written in its trimmed form, not as the raw text of the old
                ' file.
                m_INIfiles.WritePrivateProfileString("Options", "sip-register" + i.ToString, arr_sip_register(i), path_IniFile)
            Next
        End If

        '-----------------------------------------------------------------------------
        Dim h323id As String
        Dim listen_h323 As String
        Dim listen_h323_val As String
        Dim h323_address As String
        ' Parsed like the SIP TCP listener, but with 1720 as the default port.
        Dim h323_port As Integer

        h323id = m_INIfiles.ReadIni("Options", "h323-id", "", path_IniFile_old)
        If Len(h323id) > 0 Then
            ' The H.323 ID is copied verbatim when non-empty. It is also kept in h323id, which
            ' Correct_h323_numbers receives later.
            m_INIfiles.WritePrivateProfileString("Options", "h323-id", h323id, path_IniFile)
        End If

        listen_h323 = m_INIfiles.ReadIni("Options", "h323-listen", "", path_IniFile_old)
        If InStr(listen_h323, "tcp$", CompareMethod.Binary) > 0 Then
            ' Same "tcp$" tag and length arithmetic as the SIP TCP listener, so "tcp$*:1720"
            ' leaves "*:1720".
            listen_h323_val = Right(listen_h323, Len(listen_h323) - InStr(listen_h323, "tcp$", CompareMethod.Binary) - 3)
            If InStr(listen_h323_val, ":", CompareMethod.Binary) > 0 Then
                h323_address = Trim(Split(listen_h323_val, ":")(0))
                ' Example: "tcp$host:1730" gives address "host" and port 1730, which is kept.
                h323_port = Val(Microsoft.VisualBasic.Left(Trim(Split(listen_h323_val, ":")(1)), 5))
            Else
                h323_address = Trim(listen_h323_val)
                ' With no colon the port defaults to 1720, which the remapping below then changes.
                h323_port = 1720
            End If

            If h323_address = "" Then h323_address = "*"
            If h323_port = 0 Then h323_port = 1720 'Asterisk
            ' This runs after the 0 check and the no-colon default, so every path inside the tag
            ' branch that ends at 1720 is written with 1723. Example: "tcp$*" and "tcp$*:0" both
            ' give "tcp$*:1723".
            If h323_port = 1720 Then h323_port = 1723 'Zoiper
        Else
            h323_address = "*"
            h323_port = 1720 'Asterisk
        End If

        ' The H.323 listen key is always written, also when the old file had none ("tcp$*:1720" in
        ' that case).
        txt = "tcp$" + h323_address + ":" + h323_port.ToString
        m_INIfiles.WritePrivateProfileString("Options", "h323-listen", txt, path_IniFile)

        '------------------------------------------------------------------

        If m_INIfiles.IniKeyExists("Options", "fastenable", path_IniFile_old) = True Then
            m_INIfiles.WritePrivateProfileString("Options", "fastenable", "1", path_IniFile)
        End If

        If m_INIfiles.IniKeyExists("Options", "h245tunneldisable", path_IniFile_old) = True Then
            m_INIfiles.WritePrivateProfileString("Options", "h245tunneldisable", "1", path_IniFile)
        End If

        '------------------------------------------------------------------
        Dim h323_numbers As String

        h323_numbers = m_INIfiles.ReadIni("Options", "h323-numbers", "", path_IniFile_old)
        If Len(h323_numbers) > 0 Then
            ' Copied as read at first. The same key may be overwritten or cleared after
            ' Correct_h323_numbers has run.
            m_INIfiles.WritePrivateProfileString("Options", "h323-numbers", h323_numbers, path_IniFile)
        End If

        '------------------------------------------------------------------
        Dim gkaddr As String

        ' no-gatekeeper wins over require-gatekeeper, and only one of the two is written. With
        ' neither key, gk_mode is GK_UseIfAvailable.
        If m_INIfiles.IniKeyExists("Options", "no-gatekeeper", path_IniFile_old) = True Then
            gk_mode = H323GKmode.GK_DoNotUse
            m_INIfiles.WritePrivateProfileString("Options", "no-gatekeeper", "1", path_IniFile)
        Else
            If m_INIfiles.IniKeyExists("Options", "require-gatekeeper", path_IniFile_old) = True Then
                gk_mode = H323GKmode.GK_Require
                m_INIfiles.WritePrivateProfileString("Options", "require-gatekeeper", "1", path_IniFile)
            Else
                gk_mode = H323GKmode.GK_UseIfAvailable
            End If
        End If

        gkaddr = m_INIfiles.ReadIni("Options", "gatekeeper-addr", "", path_IniFile_old)
        If gkaddr <> "" Then
            ' The gatekeeper address is copied verbatim whatever gk_mode is, including
            ' GK_DoNotUse.
            m_INIfiles.WritePrivateProfileString("Options", "gatekeeper-addr", gkaddr, path_IniFile)
        End If

        '------------------------------------------------------------------
        'set use_h235
        Dim use_h235 As Boolean
        Dim h235_login As String
        Dim h235_password As String

        ' Set from the presence of the key only, like the other flags. The key's value is not
        ' read.
        use_h235 = m_INIfiles.IniKeyExists("Options", "use-h235", path_IniFile_old)
        If use_h235 = True Then
            m_INIfiles.WritePrivateProfileString("Options", "use-h235", "1", path_IniFile)
        End If

        h235_login = m_INIfiles.ReadIni("Options", "h235-login", "", path_IniFile_old)
        If Len(h235_login) > 0 Then
            ' The H.235 login is copied when non-empty and is also passed to Correct_h323_numbers
            ' later.
            m_INIfiles.WritePrivateProfileString("Options", "h235-login", h235_login, path_IniFile)
        End If

        h235_password = m_INIfiles.ReadIni("Options", "h235-password", "", path_IniFile_old)
        If Len(h235_password) > 0 Then
            ' Copied verbatim when non-empty. The password is not passed to Correct_h323_numbers,
            ' which receives only the use flag and the login.
            m_INIfiles.WritePrivateProfileString("Options", "h235-password", h235_password, path_IniFile)
        End If

        ' H.235 without a password is turned off. The use-h235 key written above is cleared with
        ' Nothing, and use_h235 is set False before Correct_h323_numbers sees it.
        If Len(h235_password) = 0 And use_h235 Then
            use_h235 = False
            m_INIfiles.WritePrivateProfileString("Options", "use-h235", Nothing, path_IniFile)
        End If

        '------------------------------------------------------------------
        Dim h323_timetolive As Integer

        ' Clamped to 6000..18000000. The default when the key is missing is 60000.
        h323_timetolive = m_INIfiles.GetPrivateProfileInt("Options", "h323-timetolive", 60000, path_IniFile_old)
        ' Example: 5000 becomes 6000 and 20000000 becomes 18000000. A value such as 60000 is
        ' written as read.
        If h323_timetolive < 6000 Then
            h323_timetolive = 6000
        ElseIf h323_timetolive > 18000000 Then
            h323_timetolive = 18000000
        End If
        m_INIfiles.WritePrivateProfileString("Options", "h323-timetolive", h323_timetolive.ToString, path_IniFile)

        '-----------------------------------------------------------------------------------------
        If Correct_h323_numbers(h323_numbers, user_name, h323id, gk_mode, use_h235, h235_login) Then
            ' When Correct_h323_numbers returns True, the value left in h323_numbers after the
            ' call replaces the copy written earlier, and an empty result clears the key with
            ' Nothing. When it returns False, the earlier copy stays.
            If h323_numbers <> "" Then
                m_INIfiles.WritePrivateProfileString("Options", "h323-numbers", h323_numbers, path_IniFile)
            Else
                m_INIfiles.WritePrivateProfileString("Options", "h323-numbers", Nothing, path_IniFile)
            End If
        End If

        Dim h323_t38Redundancy As String

        ' The H.323 redundancy comes from its own key in the old file, not from the SIP value.
        h323_t38Redundancy = m_INIfiles.ReadIni("Options", "h323-t38-redundancy", "", path_IniFile_old)
        ' Correct_Redundancy may change or empty the value. As with SIP, the key is written only
        ' when something is left.
        Correct_Redundancy(h323_t38Redundancy)
        If Len(h323_t38Redundancy) > 0 Then
            m_INIfiles.WritePrivateProfileString("Options", "h323-t38-redundancy", h323_t38Redundancy, path_IniFile)
        End If

        '---
        If m_INIfiles.IniKeyExists("Options", "sip-t38-ecm-out", path_IniFile) = True Then
            ' Read from path_IniFile, the new file. The H.323 ECM flag therefore follows the SIP
            ' T.38 ECM flag as already carried over, and no H.323 ECM key of the old file is
            ' consulted.
            m_INIfiles.WritePrivateProfileString("Options", "h323-t38-ecm-out", "1", path_IniFile)
        End If

        If m_INIfiles.IniKeyExists("Options", "sip-t38-ecm-in", path_IniFile) = True Then
            m_INIfiles.WritePrivateProfileString("Options", "h323-t38-ecm-in", "1", path_IniFile)
        End If

        ' Copies the SIP max bitrate that was already checked and written to the new file, so
        ' H.323 always gets 14400, 9600 or 4800.
        m_INIfiles.WritePrivateProfileString("Options", "h323-t38-maxbitrate-out", m_INIfiles.GetPrivateProfileInt("Options", "sip-t38-maxbitrate-out", 14400, path_IniFile), path_IniFile)
        ' The Integer returned is passed where a string is expected, so it is written as its
        ' decimal text.
        m_INIfiles.WritePrivateProfileString("Options", "h323-t38-maxbitrate-in", m_INIfiles.GetPrivateProfileInt("Options", "sip-t38-maxbitrate-in", 14400, path_IniFile), path_IniFile)

        '---
        If m_INIfiles.IniKeyExists("Options", "sip-g711fax-ecm-out", path_IniFile) = True Then
            ' The H.323 G.711 fax ECM flags follow the SIP G.711 flags written earlier, in the
            ' same way as the T.38 ones.
            m_INIfiles.WritePrivateProfileString("Options", "h323-g711fax-ecm-out", "1", path_IniFile)
        End If

        If m_INIfiles.IniKeyExists("Options", "sip-g711fax-ecm-in", path_IniFile) = True Then
            m_INIfiles.WritePrivateProfileString("Options", "h323-g711fax-ecm-in", "1", path_IniFile)
        End If

        ' Copies the checked SIP G.711 fax bitrate, so this key is also always 14400, 9600 or
        ' 4800.
        m_INIfiles.WritePrivateProfileString("Options", "h323-g711fax-maxbitrate-out", m_INIfiles.GetPrivateProfileInt("Options", "sip-g711fax-maxbitrate-out", 14400, path_IniFile), path_IniFile)
        m_INIfiles.WritePrivateProfileString("Options", "h323-g711fax-maxbitrate-in", m_INIfiles.GetPrivateProfileInt("Options", "sip-g711fax-maxbitrate-in", 14400, path_IniFile), path_IniFile)

        '----
        If Len(faxid) > 0 Then m_INIfiles.WritePrivateProfileString("Options", "h323-fax-faxid", faxid, path_IniFile)

        If Len(faxheader) > 0 Then m_INIfiles.WritePrivateProfileString("Options", "h323-fax-faxheader", faxheader, path_IniFile)

        ' Same fax inbox folder as for SIP: every protocol gets the one "fax" path under
        ' path_AppData.
        m_INIfiles.WritePrivateProfileString("Options", "h323-fax-inboxpath", System.IO.Path.Combine(path_AppData, "fax"), path_IniFile)

        Dim h323_codecs As String

        h323_codecs = Trim(m_INIfiles.ReadIni("Options", "h323-codecs", "", path_IniFile_old))
        Correct_Codecs(h323_codecs)
        ' Written even when Correct_Codecs leaves it empty, like the SIP list.
        m_INIfiles.WritePrivateProfileString("Options", "h323-codecs", h323_codecs, path_IniFile)

        Dim capi_username As String

        capi_username = m_INIfiles.ReadIni("Options", "capi-username", "", path_IniFile_old)
        ' The CAPI user name is copied verbatim when non-empty.
        If Len(capi_username) > 0 Then m_INIfiles.WritePrivateProfileString("Options", "capi-username", capi_username, path_IniFile)

        Dim capi_codecs As String

        capi_codecs = Trim(m_INIfiles.ReadIni("Options", "capi-codecs", "", path_IniFile_old))
        ' Only the two G.711 codec names are allowed, matched exactly and case-sensitive. Anything
        ' else becomes the A-law one.
        If capi_codecs <> "G.711-ALaw-64k" And capi_codecs <> "G.711-uLaw-64k" Then
            ' Example: "g.711-alaw-64k" differs only in case, yet it is replaced with
            ' "G.711-ALaw-64k" like any unknown value.
            capi_codecs = "G.711-ALaw-64k"
        End If
        m_INIfiles.WritePrivateProfileString("Options", "capi-codecs", capi_codecs, path_IniFile)

        '----
        If Len(faxid) > 0 Then m_INIfiles.WritePrivateProfileString("Options", "capi-fax-faxid", faxid, path_IniFile)

        If Len(faxheader) > 0 Then m_INIfiles.WritePrivateProfileString("Options", "capi-fax-faxheader", faxheader, path_IniFile)

        Dim bitrate_out As Integer

        '---
        If m_INIfiles.IniKeyExists("Options", "capi-fax-no-g3ext-out", path_IniFile_old) = True Then
            m_INIfiles.WritePrivateProfileString("Options", "capi-fax-no-g3ext-out", "1", path_IniFile)
        End If

        ' A missing key gives 0, so no key is written.
        bitrate_out = m_INIfiles.GetPrivateProfileInt("Options", "capi-fax-maxbitrate-out", 0, path_IniFile_old)
        ' 0 means "not set" and writes no key. A value outside the listed rates is also treated as
        ' 0, so it is dropped instead of being clamped.
        If bitrate_out <> 0 And bitrate_out <> 2400 And bitrate_out <> 4800 And bitrate_out <> 7200 And _
            bitrate_out <> 9600 And bitrate_out <> 12000 And bitrate_out <> 14400 Then
            bitrate_out = 0
        End If
        If bitrate_out > 0 Then
            ' Example: 9600 is written. 10000 is not in the list, becomes 0 and writes no key.
            m_INIfiles.WritePrivateProfileString("Options", "capi-fax-maxbitrate-out", bitrate_out.ToString, path_IniFile)
        End If

        If m_INIfiles.IniKeyExists("Options", "capi-fax-no-ecm-out", path_IniFile_old) = True Then
            m_INIfiles.WritePrivateProfileString("Options", "capi-fax-no-ecm-out", "1", path_IniFile)
        End If

        If m_INIfiles.IniKeyExists("Options", "capi-fax-hiresolution-out", path_IniFile_old) = True Then
            m_INIfiles.WritePrivateProfileString("Options", "capi-fax-hiresolution-out", "1", path_IniFile)
        End If

        '---
        Dim bitrate_in As Integer

        If m_INIfiles.IniKeyExists("Options", "capi-fax-no-g3ext-in", path_IniFile_old) = True Then
            m_INIfiles.WritePrivateProfileString("Options", "capi-fax-no-g3ext-in", "1", path_IniFile)
        End If

        ' Same accepted rates and the same drop rule as for the outgoing bitrate.
        bitrate_in = m_INIfiles.GetPrivateProfileInt("Options", "capi-fax-maxbitrate-in", 0, path_IniFile_old)
        If bitrate_in <> 0 And bitrate_in <> 2400 And bitrate_in <> 4800 And bitrate_in <> 7200 And _
            bitrate_in <> 9600 And bitrate_in <> 12000 And bitrate_in <> 14400 Then
            bitrate_in = 0
        End If
        If bitrate_in > 0 Then
            m_INIfiles.WritePrivateProfileString("Options", "capi-fax-maxbitrate-in", bitrate_in.ToString, path_IniFile)
        End If

        If m_INIfiles.IniKeyExists("Options", "capi-fax-no-ecm-in", path_IniFile_old) = True Then
            m_INIfiles.WritePrivateProfileString("Options", "capi-fax-no-ecm-in", "1", path_IniFile)
        End If

        If m_INIfiles.IniKeyExists("Options", "capi-fax-hiresolution-in", path_IniFile_old) = True Then
            m_INIfiles.WritePrivateProfileString("Options", "capi-fax-hiresolution-in", "1", path_IniFile)
        End If

        m_INIfiles.WritePrivateProfileString("Options", "capi-fax-inboxpath", System.IO.Path.Combine(path_AppData, "fax"), path_IniFile)

        '---
        If m_INIfiles.IniKeyExists("Options", "sip-g711fax-ecm-out", path_IniFile) = True Then
            ' The CAPI G.711 fax ECM flags also follow the SIP G.711 flags already written to the
            ' new file.
            m_INIfiles.WritePrivateProfileString("Options", "capi-g711fax-ecm-out", "1", path_IniFile)
        End If

        If m_INIfiles.IniKeyExists("Options", "sip-g711fax-ecm-in", path_IniFile) = True Then
            m_INIfiles.WritePrivateProfileString("Options", "capi-g711fax-ecm-in", "1", path_IniFile)
        End If

        m_INIfiles.WritePrivateProfileString("Options", "capi-g711fax-maxbitrate-out", m_INIfiles.GetPrivateProfileInt("Options", "sip-g711fax-maxbitrate-out", 14400, path_IniFile), path_IniFile)
        m_INIfiles.WritePrivateProfileString("Options", "capi-g711fax-maxbitrate-in", m_INIfiles.GetPrivateProfileInt("Options", "sip-g711fax-maxbitrate-in", 14400, path_IniFile), path_IniFile)

        '----
        If Len(faxid) > 0 Then m_INIfiles.WritePrivateProfileString("Options", "capi-g711fax-faxid", faxid, path_IniFile)

        If Len(faxheader) > 0 Then m_INIfiles.WritePrivateProfileString("Options", "capi-g711fax-faxheader", faxheader, path_IniFile)

        m_INIfiles.WritePrivateProfileString("Options", "capi-g711fax-inboxpath", System.IO.Path.Combine(path_AppData, "fax"), path_IniFile)

        '-----------------------------------------------------------------------------
        Dim arr_route() As String
        ' Same layout as arr_sip_register: slot 0 is unused and kept routes are renumbered from
        ' route1 with no gaps.
        ReDim arr_route(0)

        Dim route_tech As String
        ' route_tech is the part of a route value before the first "=", and route_line is the part
        ' after it.
        Dim route_line As String

        i = 1
        Do
            ' Not trimmed, unlike the register scan, so leading spaces stay in the value and make
            ' the prefix tests below fail.
            tmp = m_INIfiles.ReadIni("Options", "route" + i.ToString, "", path_IniFile_old)
            ' An empty but present route key is skipped. The scan ends at the first missing key.
            If Len(tmp) = 0 Then
                If m_INIfiles.IniKeyExists("Options", "route" + i.ToString, path_IniFile_old) = False Then
                    Exit Do
                End If
            Else
                ' Splits at the first "=": route_tech is the text before it and route_line
                ' everything after it, so a later "=" stays in route_line. A value without "=" is
                ' dropped.
                If InStr(tmp, "=", CompareMethod.Binary) > 0 Then
                    ' Example: "fax:abc=t38:xyz" gives route_tech "fax:abc".
                    route_tech = Microsoft.VisualBasic.Left(tmp, InStr(tmp, "=", CompareMethod.Binary) - 1)
                    ' Right keeps Len minus the position of "=", which is everything after it. In
                    ' "fax:abc=t38:xyz" the "=" is at 8 of 15, so 7 characters remain, "t38:xyz".
                    route_line = Microsoft.VisualBasic.Right(tmp, Len(tmp) - InStr(tmp, "=", CompareMethod.Binary))
                    ' VB And/AndAlso bind tighter than Or, so a source starting with t38:, fax:,
                    ' faxi: or ivr: keeps the route whatever its destination. A source starting
                    ' with sip:, (sip|, tel:, (tel|, sips:, (sips|, h323: or isdn: keeps it only
                    ' when the destination starts with t38:, fax: or faxi:.
                    If Microsoft.VisualBasic.Left(route_tech, 4) = "t38:" Or Microsoft.VisualBasic.Left(route_tech, 4) = "fax:" _
                    Or Microsoft.VisualBasic.Left(route_tech, 5) = "faxi:" Or Microsoft.VisualBasic.Left(route_tech, 4) = "ivr:" _
                    Or (Microsoft.VisualBasic.Left(route_tech, 4) = "sip:" Or Microsoft.VisualBasic.Left(route_tech, 5) = "(sip|" _
                    Or Microsoft.VisualBasic.Left(route_tech, 4) = "tel:" Or Microsoft.VisualBasic.Left(route_tech, 5) = "(tel|" _
                    Or Microsoft.VisualBasic.Left(route_tech, 5) = "sips:" Or Microsoft.VisualBasic.Left(route_tech, 6) = "(sips|" _
                    Or Microsoft.VisualBasic.Left(route_tech, 5) = "h323:" Or Microsoft.VisualBasic.Left(route_tech, 5) = "isdn:") _
                    AndAlso (Microsoft.VisualBasic.Left(route_line, 4) = "t38:" Or Microsoft.VisualBasic.Left(route_line, 4) = "fax:" _
                    Or Microsoft.VisualBasic.Left(route_line, 5) = "faxi:") Then
                        ' A kept route is stored in its original text, not rebuilt from route_tech
                        ' and route_line. Example: "sip:abc=isdn:xyz" is dropped, because its
                        ' destination does not start with t38:, fax: or faxi:.
                        ReDim Preserve arr_route(UBound(arr_route) + 1)
                        arr_route(UBound(arr_route)) = tmp
                    End If
                End If

            End If
            i += 1
        Loop

        If UBound(arr_route) > 0 Then
            For i = 1 To UBound(arr_route)
                m_INIfiles.WritePrivateProfileString("Options", "route" + i.ToString, arr_route(i), path_IniFile)
            Next
        End If

        If m_INIfiles.IniKeyExists("Options", "sip-call-log", path_IniFile_old) = True Then
            m_INIfiles.WritePrivateProfileString("Options", "sip-call-log", "1", path_IniFile)
        End If

        '--------------------------------------------------------------------------------------------
        'Route_Custom--------------------------------------------------------------------------------
        '--------------------------------------------------------------------------------------------

        Dim RouteCustomAppFile As String

        ' Read from the old Route_Custom_BuiltIn section. Every key of this block is written under
        ' Route_Custom in the new file.
        RouteCustomAppFile = m_INIfiles.ReadIni("Route_Custom_BuiltIn", "RouteCustomAppFile", "", path_IniFile_old)
        ' An empty path, or one whose file name is RouteCustom.exe, points to the copy next to the
        ' application. A custom path that no longer exists falls back to it as well. If that copy
        ' is missing too, the path is empty. The old section Route_Custom_BuiltIn is written as
        ' Route_Custom.
        If (Len(RouteCustomAppFile) = 0) Or (System.IO.Path.GetFileName(RouteCustomAppFile) = "RouteCustom.exe") Then
            ' Application.StartupPath is the folder of the running executable. Example: an old
            ' path to RouteCustom.exe in another folder is replaced by the copy next to the
            ' application, even when the old file still exists.
            RouteCustomAppFile = System.IO.Path.Combine(Application.StartupPath, "RouteCustom.exe")
            If Not System.IO.File.Exists(RouteCustomAppFile) Then RouteCustomAppFile = ""
        ElseIf Not System.IO.File.Exists(RouteCustomAppFile) Then
            RouteCustomAppFile = System.IO.Path.Combine(Application.StartupPath, "RouteCustom.exe")
            If Not System.IO.File.Exists(RouteCustomAppFile) Then RouteCustomAppFile = ""
        End If

        ' Written even when empty, so the new file always has this key.
        m_INIfiles.WritePrivateProfileString("Route_Custom", "RouteCustomAppFile", RouteCustomAppFile, path_IniFile)

        ' The Integer result is used as a Boolean: any nonzero value writes "1" and 0 writes "0".
        ' A missing key takes the given default. The same pattern is used for every 1/0 key below.
        If m_INIfiles.GetPrivateProfileInt("Route_Custom_BuiltIn", "RouteCustomCopyFax", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Route_Custom", "RouteCustomCopyFax", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Route_Custom", "RouteCustomCopyFax", "0", path_IniFile)
        End If

        Dim RouteCustomFaxFormat As String

        ' UCase makes the check case-insensitive: "pdf" is kept, as "PDF". Anything else, such as
        ' "JPG", becomes TIFF.
        RouteCustomFaxFormat = UCase(m_INIfiles.ReadIni("Route_Custom_BuiltIn", "RouteCustomFaxFormat", "TIFF", path_IniFile_old))
        If RouteCustomFaxFormat <> "TIFF" And RouteCustomFaxFormat <> "PDF" And RouteCustomFaxFormat <> "SFF" Then
            RouteCustomFaxFormat = "TIFF"
        End If
        m_INIfiles.WritePrivateProfileString("Route_Custom", "RouteCustomFaxFormat", RouteCustomFaxFormat, path_IniFile)

        Dim r_c_app_run As Boolean

        ' The Integer is converted to Boolean, so any nonzero value means on.
        r_c_app_run = m_INIfiles.GetPrivateProfileInt("Route_Custom_BuiltIn", "RouteCustomAppRun", 0, path_IniFile_old)
        ' The app can't be run without a file, so RouteCustomAppRun is forced to "0" when no path
        ' is left.
        If RouteCustomAppFile = "" Then r_c_app_run = False
        If r_c_app_run Then
            m_INIfiles.WritePrivateProfileString("Route_Custom", "RouteCustomAppRun", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Route_Custom", "RouteCustomAppRun", "0", path_IniFile)
        End If

        '--------------------------------------------------------------------------------------------
        'Route Out-----------------------------------------------------------------------------------
        '--------------------------------------------------------------------------------------------

        Dim PriorityEmail As Integer
        Dim PriorityFolder As Integer
        Dim PriorityPrinting As Integer
        Dim PriorityCustom As Integer

        ' Defaults are 1..4 for email, folder, printing and custom. Correct_RouteOutPriority
        ' adjusts all four by reference before they are written to the renamed RouteOut section.
        PriorityEmail = m_INIfiles.GetPrivateProfileInt("RouteOut_BuiltIn", "PriorityEmail", 1, path_IniFile_old)
        PriorityFolder = m_INIfiles.GetPrivateProfileInt("RouteOut_BuiltIn", "PriorityFolder", 2, path_IniFile_old)
        PriorityPrinting = m_INIfiles.GetPrivateProfileInt("RouteOut_BuiltIn", "PriorityPrinting", 3, path_IniFile_old)
        PriorityCustom = m_INIfiles.GetPrivateProfileInt("RouteOut_BuiltIn", "PriorityCustom", 4, path_IniFile_old)

        'PriorityEmail,PriorityFolder,PriorityPrinting,PriorityCustom - correct values
        Correct_RouteOutPriority(PriorityEmail, PriorityFolder, PriorityPrinting, PriorityCustom)

        ' The Integer priorities are passed where a string is expected and are written as their
        ' decimal text.
        m_INIfiles.WritePrivateProfileString("RouteOut", "PriorityEmail", PriorityEmail, path_IniFile)
        m_INIfiles.WritePrivateProfileString("RouteOut", "PriorityFolder", PriorityFolder, path_IniFile)
        m_INIfiles.WritePrivateProfileString("RouteOut", "PriorityPrinting", PriorityPrinting, path_IniFile)
        m_INIfiles.WritePrivateProfileString("RouteOut", "PriorityCustom", PriorityCustom, path_IniFile)

        '---------------------------------------------------------------------------------------
        Dim RouteCustomAppFile_RouteOut As String

        ' Read from RouteOut_Custom_BuiltIn. The results are written under RouteOut_Custom.
        RouteCustomAppFile_RouteOut = m_INIfiles.ReadIni("RouteOut_Custom_BuiltIn", "RouteCustomAppFile", "", path_IniFile_old)
        ' Same path rule as for RouteCustom.exe, using RouteOutCustom.exe next to the application.
        If (Len(RouteCustomAppFile_RouteOut) = 0) Or (System.IO.Path.GetFileName(RouteCustomAppFile_RouteOut) = "RouteOutCustom.exe") Then
            RouteCustomAppFile_RouteOut = System.IO.Path.Combine(Application.StartupPath, "RouteOutCustom.exe")
            If Not System.IO.File.Exists(RouteCustomAppFile_RouteOut) Then RouteCustomAppFile_RouteOut = ""
        ElseIf Not System.IO.File.Exists(RouteCustomAppFile_RouteOut) Then
            RouteCustomAppFile_RouteOut = System.IO.Path.Combine(Application.StartupPath, "RouteOutCustom.exe")
            If Not System.IO.File.Exists(RouteCustomAppFile_RouteOut) Then RouteCustomAppFile_RouteOut = ""
        End If

        m_INIfiles.WritePrivateProfileString("RouteOut_Custom", "RouteCustomAppFile", RouteCustomAppFile_RouteOut, path_IniFile)
        If m_INIfiles.GetPrivateProfileInt("RouteOut_Custom_BuiltIn", "RouteCustomCopyFax", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("RouteOut_Custom", "RouteCustomCopyFax", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("RouteOut_Custom", "RouteCustomCopyFax", "0", path_IniFile)
        End If

        Dim RouteCustomFaxFormat_RouteOut As String

        RouteCustomFaxFormat_RouteOut = UCase(m_INIfiles.ReadIni("RouteOut_Custom_BuiltIn", "RouteCustomFaxFormat", "TIFF", path_IniFile_old))
        If RouteCustomFaxFormat_RouteOut <> "TIFF" And RouteCustomFaxFormat_RouteOut <> "PDF" And RouteCustomFaxFormat_RouteOut <> "SFF" Then
            RouteCustomFaxFormat_RouteOut = "TIFF"
        End If
        m_INIfiles.WritePrivateProfileString("RouteOut_Custom", "RouteCustomFaxFormat", RouteCustomFaxFormat_RouteOut, path_IniFile)

        ' Only the RouteOut block has a RouteCustomCopyAudio key. It defaults to on when missing.
        If m_INIfiles.GetPrivateProfileInt("RouteOut_Custom_BuiltIn", "RouteCustomCopyAudio", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("RouteOut_Custom", "RouteCustomCopyAudio", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("RouteOut_Custom", "RouteCustomCopyAudio", "0", path_IniFile)
        End If

        Dim r_c_app_run_RouteOut As Boolean

        r_c_app_run_RouteOut = m_INIfiles.GetPrivateProfileInt("RouteOut_Custom_BuiltIn", "RouteCustomAppRun", 0, path_IniFile_old)
        ' Forced off when no RouteOut app file remains.
        If RouteCustomAppFile_RouteOut = "" Then r_c_app_run_RouteOut = False
        If r_c_app_run_RouteOut Then
            m_INIfiles.WritePrivateProfileString("RouteOut_Custom", "RouteCustomAppRun", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("RouteOut_Custom", "RouteCustomAppRun", "0", path_IniFile)
        End If

        '-----------------------------------------------------------------------------------------
        'Audio-----------------------------------------------------------------------------------
        '--------------------------------------------------------------------------------------------

        Dim AudioOutRetryNumber As Integer
        Dim AudioOutRetryInterval As Integer

        ' Example: -3 becomes 0 and 150 becomes 99. A missing key gives 1.
        AudioOutRetryNumber = m_INIfiles.GetPrivateProfileInt("Audio", "AudioOutRetryNumber", 1, path_IniFile_old)
        ' Retry count clamped to 0..99 and retry interval to 0..999. The Fax section below uses
        ' the same limits.
        If AudioOutRetryNumber < 0 Then
            AudioOutRetryNumber = 0
        ElseIf AudioOutRetryNumber > 99 Then
            AudioOutRetryNumber = 99
        End If
        m_INIfiles.WritePrivateProfileString("Audio", "AudioOutRetryNumber", AudioOutRetryNumber.ToString, path_IniFile)

        ' Example: 1500 becomes 999. A missing key gives 10.
        AudioOutRetryInterval = m_INIfiles.GetPrivateProfileInt("Audio", "AudioOutRetryInterval", 10, path_IniFile_old)
        If AudioOutRetryInterval < 0 Then
            AudioOutRetryInterval = 0
        ElseIf AudioOutRetryInterval > 999 Then
            AudioOutRetryInterval = 999
        End If
        m_INIfiles.WritePrivateProfileString("Audio", "AudioOutRetryInterval", AudioOutRetryInterval.ToString, path_IniFile)

        ' Open commands are copied as they are, without checking, with a default only when the key
        ' is missing.
        m_INIfiles.WritePrivateProfileString("Audio", "OpenWavCommand", m_INIfiles.ReadIni("Audio", "OpenWavCommand", "explorer", path_IniFile_old), path_IniFile)

        ' The audio send folder is always reset to "audioout" under path_AppData.
        m_INIfiles.WritePrivateProfileString("Audio", "AudioSendPath", System.IO.Path.Combine(path_AppData, "audioout"), path_IniFile)

        '--------------------------------------------------------------------------------------------
        'Fax-----------------------------------------------------------------------------------------
        '--------------------------------------------------------------------------------------------
        Dim FaxDefaultMode As String
        Dim FaxInSaveFormat As String
        Dim FaxOutRetryNumber As Integer
        Dim FaxOutRetryInterval As Integer

        ' Fax mode is lower-cased and must be t38, audio or isdn; otherwise it becomes "audio".
        ' Mail2Fax FaxMode follows the same rule.
        FaxDefaultMode = LCase(m_INIfiles.ReadIni("Fax", "FaxDefaultMode", "audio", path_IniFile_old))
        ' LCase makes the check case-insensitive: "T38" is kept, as "t38", while "fax" becomes
        ' "audio".
        If FaxDefaultMode <> "t38" And FaxDefaultMode <> "audio" And FaxDefaultMode <> "isdn" Then
            FaxDefaultMode = "audio"
        End If
        m_INIfiles.WritePrivateProfileString("Fax", "FaxDefaultMode", FaxDefaultMode, path_IniFile)

        ' Formats are upper-cased and must be TIFF, PDF or SFF; otherwise TIFF. The same check is
        ' used for every fax format key below.
        FaxInSaveFormat = UCase(m_INIfiles.ReadIni("Fax", "FaxInSaveFormat", "TIFF", path_IniFile_old))
        If FaxInSaveFormat <> "TIFF" And FaxInSaveFormat <> "PDF" And FaxInSaveFormat <> "SFF" Then
            FaxInSaveFormat = "TIFF"
        End If
        m_INIfiles.WritePrivateProfileString("Fax", "FaxInSaveFormat", FaxInSaveFormat, path_IniFile)

        FaxOutRetryNumber = m_INIfiles.GetPrivateProfileInt("Fax", "FaxOutRetryNumber", 1, path_IniFile_old)
        If FaxOutRetryNumber < 0 Then
            FaxOutRetryNumber = 0
        ElseIf FaxOutRetryNumber > 99 Then
            FaxOutRetryNumber = 99
        End If
        m_INIfiles.WritePrivateProfileString("Fax", "FaxOutRetryNumber", FaxOutRetryNumber.ToString, path_IniFile)

        FaxOutRetryInterval = m_INIfiles.GetPrivateProfileInt("Fax", "FaxOutRetryInterval", 10, path_IniFile_old)
        If FaxOutRetryInterval < 0 Then
            FaxOutRetryInterval = 0
        ElseIf FaxOutRetryInterval > 999 Then
            FaxOutRetryInterval = 999
        End If
        m_INIfiles.WritePrivateProfileString("Fax", "FaxOutRetryInterval", FaxOutRetryInterval.ToString, path_IniFile)

        m_INIfiles.WritePrivateProfileString("Fax", "OpenTiffCommand", m_INIfiles.ReadIni("Fax", "OpenTiffCommand", "rundll32 shimgvw.dll,ImageView_Fullscreen", path_IniFile_old), path_IniFile)

        m_INIfiles.WritePrivateProfileString("Fax", "OpenPdfCommand", m_INIfiles.ReadIni("Fax", "OpenPdfCommand", "explorer", path_IniFile_old), path_IniFile)

        m_INIfiles.WritePrivateProfileString("Fax", "OpenSffCommand", m_INIfiles.ReadIni("Fax", "OpenSffCommand", "explorer", path_IniFile_old), path_IniFile)

        '--------------------------------------------------------------------------------------------
        'Send----------------------------------------------------------------------------------------
        '--------------------------------------------------------------------------------------------

        m_INIfiles.WritePrivateProfileString("Send", "SendPath", System.IO.Path.Combine(path_AppData, "faxout"), path_IniFile)

        ' FaxSffMode is written only on request. Otherwise the key is absent from the new file.
        If SetSp Then
            ' This key goes into the Fax section, although the line sits among the Send keys.
            m_INIfiles.WritePrivateProfileString("Fax", "FaxSffMode", "1", path_IniFile)
        End If

        '--------------------------------------------------------------------------------------------
        'Fax Converting------------------------------------------------------------------------------
        '--------------------------------------------------------------------------------------------

        If m_INIfiles.GetPrivateProfileInt("Fax Converting", "conv_PDF_format", 1, path_IniFile_old) Then
            ' The PDF, TIFF, SFF and QFX conversion flags default to on when missing. The BMP,
            ' JPEG, GIF, PNG, ICO and WMF flags below default to off.
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_PDF_format", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_PDF_format", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Fax Converting", "conv_TIFF_format", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_TIFF_format", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_TIFF_format", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Fax Converting", "conv_SFF_format", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_SFF_format", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_SFF_format", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Fax Converting", "conv_QFX_format", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_QFX_format", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_QFX_format", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Fax Converting", "conv_BMP_format", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_BMP_format", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_BMP_format", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Fax Converting", "conv_JPEG_format", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_JPEG_format", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_JPEG_format", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Fax Converting", "conv_GIF_format", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_GIF_format", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_GIF_format", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Fax Converting", "conv_PNG_format", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_PNG_format", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_PNG_format", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Fax Converting", "conv_ICO_format", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_ICO_format", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_ICO_format", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Fax Converting", "conv_WMF_format", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_WMF_format", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_WMF_format", "0", path_IniFile)
        End If

        Dim conv_Resolution As String
        Dim conv_Compression As Integer

        conv_Resolution = m_INIfiles.ReadIni("Fax Converting", "conv_Resolution", "204x196", path_IniFile_old)
        ' Only the two exact resolution strings are accepted, case-sensitive. Anything else
        ' becomes 204x196.
        If conv_Resolution <> "204x196" And conv_Resolution <> "204x98" Then conv_Resolution = "204x196"
        ' Example: "204X196" differs in case and becomes "204x196".
        m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_Resolution", conv_Resolution, path_IniFile)

        conv_Compression = m_INIfiles.GetPrivateProfileInt("Fax Converting", "conv_Compression", 3, path_IniFile_old)
        ' Compression outside 2..6 becomes 3.
        If conv_Compression < 2 Or conv_Compression > 6 Then conv_Compression = 3
        ' Example: 1 or 7 becomes 3, while 2 and 6 are kept.
        m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_Compression", conv_Compression.ToString, path_IniFile)

        If m_INIfiles.GetPrivateProfileInt("Fax Converting", "conv_AutoRotatePage", 1, path_IniFile_old) Then
            ' AutoRotatePage, A4Page and Halftone all default to on when missing.
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_AutoRotatePage", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_AutoRotatePage", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Fax Converting", "conv_A4Page", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_A4Page", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_A4Page", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Fax Converting", "conv_Halftone", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_Halftone", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Fax Converting", "conv_Halftone", "0", path_IniFile)
        End If


        '--------------------------------------------------------------------------------------------
        'Cover pajes---------------------------------------------------------------------------------
        '--------------------------------------------------------------------------------------------
        Dim CoverPageName As String
        Dim cpage_resolution As String
        Dim cpage_compression As Integer
        ' Filled from an Integer key. It is read again and reused later for the Mail2Fax cover
        ' page.
        Dim UseServerCoverPage As Boolean

        If m_INIfiles.GetPrivateProfileInt("Cover Pages", "AttachCoverPage", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Cover Pages", "AttachCoverPage", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Cover Pages", "AttachCoverPage", "0", path_IniFile)
        End If

        cpage_resolution = m_INIfiles.ReadIni("Cover Pages", "ResolutionCoverPageOnly", "204x196", path_IniFile_old)
        If cpage_resolution <> "204x196" And cpage_resolution <> "204x98" Then
            ' Same two accepted resolutions as conv_Resolution.
            cpage_resolution = "204x196"
        End If
        m_INIfiles.WritePrivateProfileString("Cover Pages", "ResolutionCoverPageOnly", cpage_resolution, path_IniFile)

        cpage_compression = m_INIfiles.GetPrivateProfileInt("Cover Pages", "CompressionCoverPageOnly", 3, path_IniFile_old)
        ' Same 2..6 range and fallback of 3 as conv_Compression.
        If cpage_compression < 2 Or cpage_compression > 6 Then cpage_compression = 3
        m_INIfiles.WritePrivateProfileString("Cover Pages", "CompressionCoverPageOnly", cpage_compression.ToString, path_IniFile)

        ' Defaults to the server cover page when the key is missing.
        UseServerCoverPage = m_INIfiles.GetPrivateProfileInt("Cover Pages", "UseServerCoverPage", 1, path_IniFile_old)
        CoverPageName = m_INIfiles.ReadIni("Cover Pages", "CoverPageName", "generic", path_IniFile_old)
        ' A custom cover page is kept only when its file still exists. Otherwise the server cover
        ' page is used.
        If UseServerCoverPage = False Then
            ' File.Exists also returns False for an empty or invalid path. Example: a custom cover
            ' page whose file was deleted switches to server mode, and the name check below then
            ' turns its full path into "generic".
            If System.IO.File.Exists(CoverPageName) = False Then
                UseServerCoverPage = True
            End If
        End If

        If UseServerCoverPage = True Then
            ' Server cover page names are compared in lower case but written as they were.
            ' Example: "URGENT" is kept as "URGENT", and an unknown name becomes "generic".
            Select Case LCase(CoverPageName)
                Case "confident", "fyi", "generic", "urgent"
                    'no
                Case Else
                    CoverPageName = "generic"
            End Select
        End If

        If UseServerCoverPage = True Then
            m_INIfiles.WritePrivateProfileString("Cover Pages", "UseServerCoverPage", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Cover Pages", "UseServerCoverPage", "0", path_IniFile)
        End If
        ' Written in both modes. A custom page keeps its full file path, and a server page keeps
        ' one of the four names.
        m_INIfiles.WritePrivateProfileString("Cover Pages", "CoverPageName", CoverPageName, path_IniFile)

        '---
        m_INIfiles.WritePrivateProfileString("Cover Pages", "CoverPageSubject", m_INIfiles.ReadIni("Cover Pages", "CoverPageSubject", "", path_IniFile_old), path_IniFile)

        '---
        tmp = m_INIfiles.ReadIniMultiString("Cover Pages", "CoverPageNote", "", path_IniFile_old)
        If tmp <> "" Then
            ' Line breaks are stored as the two characters backslash and n, so the note fits on
            ' one line of the file. Example: "a", a line break and "b" are written as "a\nb".
            m_INIfiles.WritePrivateProfileString("Cover Pages", "CoverPageNote", Replace(tmp, vbNewLine, "\n"), path_IniFile)
        Else
            ' An empty note still writes the key, with an empty value.
            m_INIfiles.WritePrivateProfileString("Cover Pages", "CoverPageNote", "", path_IniFile)
        End If

        '---
        m_INIfiles.WritePrivateProfileString("Cover Pages", "SdrName", m_INIfiles.ReadIni("Cover Pages", "SdrName", "", path_IniFile_old), path_IniFile)
        ' The sender fields are copied verbatim with an empty default, so each key is present in
        ' the new file even when the old file lacks it.
        m_INIfiles.WritePrivateProfileString("Cover Pages", "SdrFaxNumber", m_INIfiles.ReadIni("Cover Pages", "SdrFaxNumber", "", path_IniFile_old), path_IniFile)
        m_INIfiles.WritePrivateProfileString("Cover Pages", "SdrCompany", m_INIfiles.ReadIni("Cover Pages", "SdrCompany", "", path_IniFile_old), path_IniFile)
        m_INIfiles.WritePrivateProfileString("Cover Pages", "SdrDepartment", m_INIfiles.ReadIni("Cover Pages", "SdrDepartment", "", path_IniFile_old), path_IniFile)
        m_INIfiles.WritePrivateProfileString("Cover Pages", "SdrTitle", m_INIfiles.ReadIni("Cover Pages", "SdrTitle", "", path_IniFile_old), path_IniFile)
        m_INIfiles.WritePrivateProfileString("Cover Pages", "SdrOfficeLocation", m_INIfiles.ReadIni("Cover Pages", "SdrOfficeLocation", "", path_IniFile_old), path_IniFile)
        m_INIfiles.WritePrivateProfileString("Cover Pages", "SdrHomePhone", m_INIfiles.ReadIni("Cover Pages", "SdrHomePhone", "", path_IniFile_old), path_IniFile)
        m_INIfiles.WritePrivateProfileString("Cover Pages", "SdrOfficePhone", m_INIfiles.ReadIni("Cover Pages", "SdrOfficePhone", "", path_IniFile_old), path_IniFile)

        '---
        tmp = m_INIfiles.ReadIniMultiString("Cover Pages", "SdrAddress", "", path_IniFile_old)
        If tmp <> "" Then
            ' Same line-break encoding as for the cover page note.
            m_INIfiles.WritePrivateProfileString("Cover Pages", "SdrAddress", Replace(tmp, vbNewLine, "\n"), path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Cover Pages", "SdrAddress", "", path_IniFile)
        End If

        '--------------------------------------------------------------------------------------------
        'SendFaxExe_Test-----------------------------------------------------------------------------
        '--------------------------------------------------------------------------------------------

        If m_INIfiles.GetPrivateProfileInt("SendFaxExe", "ClearSendFaxDebugLogAtStartup", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("SendFaxExe", "ClearSendFaxDebugLogAtStartup", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("SendFaxExe", "ClearSendFaxDebugLogAtStartup", "0", path_IniFile)
        End If

        ' The SendFaxExe_Test section is always rebuilt with fixed defaults. Nothing is taken from
        ' the old file.
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "ConsoleMode", "0", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "FaxNumber", "", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "RecipientName", "", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "UseRecipientList", "0", path_IniFile)
        ' The list files are placed in a SendFax folder under path_AppData. The folder itself is
        ' not created here.
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "RecipientList", System.IO.Path.Combine(path_AppData, "SendFax\Recipients.txt"), path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "FileName", "", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "UseFileList", "0", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "FileList", System.IO.Path.Combine(path_AppData, "SendFax\FileList.txt"), path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "OverrideResolution", "0", path_IniFile)
        ' The fixed resolution and compression match the defaults used for conv_Resolution and
        ' conv_Compression.
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "Resolution", "204x196", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "OverrideCompression", "0", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "Compression", "3", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "OverrideAutoRotatePage", "0", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "AutoRotatePage", "0", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "OverrideA4Page", "0", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "A4Page", "0", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "OverrideHalftone", "0", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "Halftone", "0", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "ForceDirectConvert", "0", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "ForcePrint", "0", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "UseOriginalTIFF", "0", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "OverrideAttachCoverPage", "0", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "AttachCoverPage", "0", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "OverrideCoverInfo", "0", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "CoverInfoIniFile", System.IO.Path.Combine(path_AppData, "SendFax\coverpage.ini"), path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "OverrideFaxStationID", "0", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "FaxStationID", "", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "OverrideFaxHeader", "0", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "FaxHeader", "", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "OverrideFaxProtocol", "0", path_IniFile)
        ' The test protocol "audio" is one of the values that the FaxDefaultMode check accepts.
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "FaxProtocol", "audio", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "UseSchedule", "0", path_IniFile)
        ' Now.ToString uses the current culture's date format of the machine running the upgrade.
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "Schedule", Now.ToString, path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "UseSubmission", "0", path_IniFile)
        ' Schedule and Submission each take the time of their own call, so they can differ by the
        ' time between the two writes.
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "Submission", Now.ToString, path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "OverrideEmailNotify", "0", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "EmailNotify", "0", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "OverrideEmailTo", "0", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "EmailTo", "", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "EmailCC", "", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "EmailBCC", "", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "OverrideEmailAttach", "0", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "EmailAttach", "0", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "OverrideEmailFormat", "0", path_IniFile)
        ' EmailFormat TIFF matches the fallback of the fax format checks.
        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "EmailFormat", "TIFF", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "DoNotCloseConsole", "0", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "EnableDebugLog", "0", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendFaxExe_Test", "EnableSimpleLog", "0", path_IniFile)


        '--------------------------------------------------------------------------------------------
        'SendAudioExe_Test---------------------------------------------------------------------------
        '--------------------------------------------------------------------------------------------

        If m_INIfiles.GetPrivateProfileInt("SendAudioExe", "ClearSendAudioDebugLogAtStartup", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("SendAudioExe", "ClearSendAudioDebugLogAtStartup", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("SendAudioExe", "ClearSendAudioDebugLogAtStartup", "0", path_IniFile)
        End If

        ' The SendAudioExe_Test section is also reset to fixed defaults.
        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "ConsoleMode", "0", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "PhoneNumber", "", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "UseRecipientList", "0", path_IniFile)
        ' Same layout as the fax test lists, under a SendAudio folder in path_AppData.
        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "RecipientList", System.IO.Path.Combine(path_AppData, "SendAudio\Recipients.txt"), path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "FileName", "", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "UseOriginalWAV", "0", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "UseSchedule", "0", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "Schedule", Now.ToString, path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "UseSubmission", "0", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "Submission", Now.ToString, path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "OverrideEmailNotify", "0", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "EmailNotify", "0", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "OverrideEmailTo", "0", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "EmailTo", "", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "EmailCC", "", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "EmailBCC", "", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "OverrideEmailAttach", "0", path_IniFile)
        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "EmailAttach", "0", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "DoNotCloseConsole", "0", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "EnableDebugLog", "0", path_IniFile)

        m_INIfiles.WritePrivateProfileString("SendAudioExe_Test", "EnableSimpleLog", "0", path_IniFile)

        '--------------------------------------------------------------------------------------------
        'Mail2Fax------------------------------------------------------------------------------------
        '--------------------------------------------------------------------------------------------

        If m_INIfiles.GetPrivateProfileInt("Mail2Fax_BuiltIn", "Mail2FaxEnabled", 0, path_IniFile_old) Then
            ' Mail2Fax keys are read from Mail2Fax_BuiltIn and written to Mail2Fax. Mail2Fax stays
            ' off unless the old file turned it on.
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "Mail2FaxEnabled", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "Mail2FaxEnabled", "0", path_IniFile)
        End If

        '---
        If m_INIfiles.GetPrivateProfileInt("Mail2Fax_BuiltIn", "EmailAttachments_AllowAll", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailAttachments_AllowAll", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailAttachments_AllowAll", "0", path_IniFile)
        End If

        Dim EmailAttachments_Ext As String

        ' Extensions are upper-cased before Correct_FileExtensions corrects the list.
        EmailAttachments_Ext = UCase(m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "EmailAttachments_Ext", ".TIF;.PDF;.TXT;.WAV", path_IniFile_old))
        ' The value as left by Correct_FileExtensions is what gets written. When the key is
        ' missing, the default list is used, already in upper case.
        Correct_FileExtensions(EmailAttachments_Ext)
        m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailAttachments_Ext", EmailAttachments_Ext, path_IniFile)

        '---
        If m_INIfiles.GetPrivateProfileInt("Mail2Fax_BuiltIn", "UseDefaultFaxMode", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "UseDefaultFaxMode", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "UseDefaultFaxMode", "0", path_IniFile)
        End If

        Dim FaxMode As String
        FaxMode = LCase(m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "FaxMode", "audio", path_IniFile_old))
        If FaxMode <> "t38" And FaxMode <> "audio" And FaxMode <> "isdn" Then
            FaxMode = "audio"
        End If
        m_INIfiles.WritePrivateProfileString("Mail2Fax", "FaxMode", FaxMode, path_IniFile)

        '---
        If m_INIfiles.GetPrivateProfileInt("Mail2Fax_BuiltIn", "UseDefaultFaxStationID", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "UseDefaultFaxStationID", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "UseDefaultFaxStationID", "0", path_IniFile)
        End If

        Dim FaxStationID As String

        FaxStationID = m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "FaxStationID", "", path_IniFile_old)
        ' Station ID and headline use the same 20- and 50-character limits as the fax ID and
        ' header.
        If Len(FaxStationID) > 20 Then FaxStationID = Microsoft.VisualBasic.Left(FaxStationID, 20)
        ' Unlike sip-fax-faxid, this key is written even when empty.
        m_INIfiles.WritePrivateProfileString("Mail2Fax", "FaxStationID", FaxStationID, path_IniFile)

        '---
        If m_INIfiles.GetPrivateProfileInt("Mail2Fax_BuiltIn", "UseDefaultFaxHeadLine", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "UseDefaultFaxHeadLine", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "UseDefaultFaxHeadLine", "0", path_IniFile)
        End If

        Dim FaxHeadLine As String

        FaxHeadLine = m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "FaxHeadLine", "", path_IniFile_old)
        If Len(FaxHeadLine) > 50 Then FaxHeadLine = Microsoft.VisualBasic.Left(FaxHeadLine, 50)
        ' Example: a 60-character headline keeps its first 50 characters. An empty one is written
        ' as empty.
        m_INIfiles.WritePrivateProfileString("Mail2Fax", "FaxHeadLine", FaxHeadLine, path_IniFile)

        '---
        If m_INIfiles.GetPrivateProfileInt("Mail2Fax_BuiltIn", "EmailNotify_Enabled", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Enabled", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Enabled", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Mail2Fax_BuiltIn", "EmailNotify_AttachFax", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_AttachFax", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_AttachFax", "0", path_IniFile)
        End If

        Dim EmailNotify_FaxFormat As String

        EmailNotify_FaxFormat = UCase(m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "EmailNotify_FaxFormat", "TIFF", path_IniFile_old))
        If EmailNotify_FaxFormat <> "TIFF" And EmailNotify_FaxFormat <> "PDF" And EmailNotify_FaxFormat <> "SFF" Then
            EmailNotify_FaxFormat = "TIFF"
        End If
        m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_FaxFormat", EmailNotify_FaxFormat, path_IniFile)

        If m_INIfiles.GetPrivateProfileInt("Mail2Fax_BuiltIn", "EmailNotify_AttachAudio", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_AttachAudio", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_AttachAudio", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Mail2Fax_BuiltIn", "EmailNotify_Filenames_Fax_UseDefault", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Filenames_Fax_UseDefault", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Filenames_Fax_UseDefault", "0", path_IniFile)
        End If

        Dim EmailNotify_Filenames_Fax_Template As String

        EmailNotify_Filenames_Fax_Template = m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "EmailNotify_Filenames_Fax_Template", "FAX [%RecipientFaxNumber%] {%StartTime%} (%Status%)", path_IniFile_old)
        ' An empty template in the old file also falls back to the default template.
        If EmailNotify_Filenames_Fax_Template = "" Then EmailNotify_Filenames_Fax_Template = "FAX [%RecipientFaxNumber%] {%StartTime%} (%Status%)"
        m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Filenames_Fax_Template", EmailNotify_Filenames_Fax_Template, path_IniFile)

        Dim EmailNotify_Filenames_Fax_Locale As String

        EmailNotify_Filenames_Fax_Locale = m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "EmailNotify_Filenames_Fax_Locale", "", path_IniFile_old)
        ' An unknown or empty locale is replaced with the current culture name of the machine
        ' running the upgrade, not a fixed one.
        If EmailNotify_Filenames_Fax_Locale = "" Or Not IsCultureExists(EmailNotify_Filenames_Fax_Locale) Then
            EmailNotify_Filenames_Fax_Locale = System.Globalization.CultureInfo.CurrentCulture.Name
        End If
        m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Filenames_Fax_Locale", EmailNotify_Filenames_Fax_Locale, path_IniFile)

        Dim EmailNotify_Filenames_Fax_UseDatePart As Boolean
        Dim EmailNotify_Filenames_Fax_UseTimePart As Boolean

        EmailNotify_Filenames_Fax_UseDatePart = m_INIfiles.GetPrivateProfileInt("Mail2Fax_BuiltIn", "EmailNotify_Filenames_Fax_UseDatePart", 1, path_IniFile_old)
        EmailNotify_Filenames_Fax_UseTimePart = m_INIfiles.GetPrivateProfileInt("Mail2Fax_BuiltIn", "EmailNotify_Filenames_Fax_UseTimePart", 1, path_IniFile_old)
        ' At least one of the date and time parts must be on. If both are off, the date part is
        ' turned on.
        If Not EmailNotify_Filenames_Fax_UseDatePart And Not EmailNotify_Filenames_Fax_UseTimePart Then
            ' Example: if both keys are 0, the date part is turned on and the time part stays off.
            ' If either of them is on, both are kept as read.
            EmailNotify_Filenames_Fax_UseDatePart = True
        End If

        ' The date and time format strings are copied verbatim, with an empty default and no
        ' check.
        m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Filenames_Fax_DateFormat", m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "EmailNotify_Filenames_Fax_DateFormat", "", path_IniFile_old), path_IniFile)
        If EmailNotify_Filenames_Fax_UseDatePart Then
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Filenames_Fax_UseDatePart", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Filenames_Fax_UseDatePart", "0", path_IniFile)
        End If

        m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Filenames_Fax_TimeFormat", m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "EmailNotify_Filenames_Fax_TimeFormat", "", path_IniFile_old), path_IniFile)
        If EmailNotify_Filenames_Fax_UseTimePart Then
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Filenames_Fax_UseTimePart", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Filenames_Fax_UseTimePart", "0", path_IniFile)
        End If

        ' The audio file name settings follow the same rules as the fax ones: the default template
        ' when empty, the current culture for an unknown locale, and the date part forced on when
        ' both parts are off.
        If m_INIfiles.GetPrivateProfileInt("Mail2Fax_BuiltIn", "EmailNotify_Filenames_Audio_UseDefault", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Filenames_Audio_UseDefault", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Filenames_Audio_UseDefault", "0", path_IniFile)
        End If

        Dim EmailNotify_Filenames_Audio_Template As String

        EmailNotify_Filenames_Audio_Template = m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "EmailNotify_Filenames_Audio_Template", "AUDIO [%RecipientPhoneNumber%] {%StartTime%} (%Status%)", path_IniFile_old)
        If EmailNotify_Filenames_Audio_Template = "" Then EmailNotify_Filenames_Audio_Template = "AUDIO [%RecipientPhoneNumber%] {%StartTime%} (%Status%)"
        m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Filenames_Audio_Template", EmailNotify_Filenames_Audio_Template, path_IniFile)

        Dim EmailNotify_Filenames_Audio_Locale As String

        EmailNotify_Filenames_Audio_Locale = m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "EmailNotify_Filenames_Audio_Locale", "", path_IniFile_old)
        If EmailNotify_Filenames_Audio_Locale = "" Or Not IsCultureExists(EmailNotify_Filenames_Audio_Locale) Then
            EmailNotify_Filenames_Audio_Locale = System.Globalization.CultureInfo.CurrentCulture.Name
        End If
        m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Filenames_Audio_Locale", EmailNotify_Filenames_Audio_Locale, path_IniFile)

        Dim EmailNotify_Filenames_Audio_UseDatePart As Boolean
        Dim EmailNotify_Filenames_Audio_UseTimePart As Boolean

        EmailNotify_Filenames_Audio_UseDatePart = m_INIfiles.GetPrivateProfileInt("Mail2Fax_BuiltIn", "EmailNotify_Filenames_Audio_UseDatePart", 1, path_IniFile_old)
        EmailNotify_Filenames_Audio_UseTimePart = m_INIfiles.GetPrivateProfileInt("Mail2Fax_BuiltIn", "EmailNotify_Filenames_Audio_UseTimePart", 1, path_IniFile_old)
        If Not EmailNotify_Filenames_Audio_UseDatePart And Not EmailNotify_Filenames_Audio_UseTimePart Then
            EmailNotify_Filenames_Audio_UseDatePart = True
        End If

        m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Filenames_Audio_DateFormat", m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "EmailNotify_Filenames_Audio_DateFormat", "", path_IniFile_old), path_IniFile)
        If EmailNotify_Filenames_Audio_UseDatePart Then
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Filenames_Audio_UseDatePart", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Filenames_Audio_UseDatePart", "0", path_IniFile)
        End If

        m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Filenames_Audio_TimeFormat", m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "EmailNotify_Filenames_Audio_TimeFormat", "", path_IniFile_old), path_IniFile)
        If EmailNotify_Filenames_Audio_UseTimePart Then
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Filenames_Audio_UseTimePart", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "EmailNotify_Filenames_Audio_UseTimePart", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Mail2Fax_BuiltIn", "AttachCoverPage", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "AttachCoverPage", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "AttachCoverPage", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Mail2Fax_BuiltIn", "AllowCoverPageOnlyFaxes", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "AllowCoverPageOnlyFaxes", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "AllowCoverPageOnlyFaxes", "0", path_IniFile)
        End If

        Dim CoverPageName_Mail2Fax As String

        ' UseServerCoverPage is reused from the Cover Pages block and read again here from the
        ' Mail2Fax_BuiltIn keys, with the same existence and name rules.
        UseServerCoverPage = m_INIfiles.GetPrivateProfileInt("Mail2Fax_BuiltIn", "UseServerCoverPage", 1, path_IniFile_old)
        CoverPageName_Mail2Fax = m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "CoverPageName", "generic", path_IniFile_old)
        ' The Mail2Fax cover page is checked separately from the Cover Pages one, so the two can
        ' end up in different modes.
        If UseServerCoverPage = False Then
            If System.IO.File.Exists(CoverPageName_Mail2Fax) = False Then
                UseServerCoverPage = True
            End If
        End If

        If UseServerCoverPage = True Then
            Select Case LCase(CoverPageName_Mail2Fax)
                Case "confident", "fyi", "generic", "urgent"
                    'no
                Case Else
                    CoverPageName_Mail2Fax = "generic"
            End Select
        End If

        If UseServerCoverPage = True Then
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "UseServerCoverPage", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "UseServerCoverPage", "0", path_IniFile)
        End If
        m_INIfiles.WritePrivateProfileString("Mail2Fax", "CoverPageName", CoverPageName_Mail2Fax, path_IniFile)

        '----
        If m_INIfiles.GetPrivateProfileInt("Mail2Fax_BuiltIn", "UseDefaultSender", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "UseDefaultSender", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "UseDefaultSender", "0", path_IniFile)
        End If
        ' The Mail2Fax sender fields are copied verbatim like the Cover Pages ones, and each key
        ' is written even when empty.
        m_INIfiles.WritePrivateProfileString("Mail2Fax", "SdrName", m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "SdrName", "", path_IniFile_old), path_IniFile)
        m_INIfiles.WritePrivateProfileString("Mail2Fax", "SdrFaxNumber", m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "SdrFaxNumber", "", path_IniFile_old), path_IniFile)
        m_INIfiles.WritePrivateProfileString("Mail2Fax", "SdrCompany", m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "SdrCompany", "", path_IniFile_old), path_IniFile)
        m_INIfiles.WritePrivateProfileString("Mail2Fax", "SdrDepartment", m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "SdrDepartment", "", path_IniFile_old), path_IniFile)
        m_INIfiles.WritePrivateProfileString("Mail2Fax", "SdrTitle", m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "SdrTitle", "", path_IniFile_old), path_IniFile)
        m_INIfiles.WritePrivateProfileString("Mail2Fax", "SdrOfficeLocation", m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "SdrOfficeLocation", "", path_IniFile_old), path_IniFile)
        m_INIfiles.WritePrivateProfileString("Mail2Fax", "SdrHomePhone", m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "SdrHomePhone", "", path_IniFile_old), path_IniFile)
        m_INIfiles.WritePrivateProfileString("Mail2Fax", "SdrOfficePhone", m_INIfiles.ReadIni("Mail2Fax_BuiltIn", "SdrOfficePhone", "", path_IniFile_old), path_IniFile)

        '---
        Dim SdrAddress As String

        SdrAddress = m_INIfiles.ReadIniMultiString("Mail2Fax_BuiltIn", "SdrAddress", "", path_IniFile_old)
        ' Unlike the Cover Pages address, this key is written even when empty. Replace gives Nothing
        ' for an empty string, which would delete the key, so "" is appended.
        m_INIfiles.WritePrivateProfileString("Mail2Fax", "SdrAddress", Replace(SdrAddress, vbNewLine, "\n") & "", path_IniFile)

        '----
        If m_INIfiles.GetPrivateProfileInt("Mail2Fax_BuiltIn", "Mail2FaxLogEnabled", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "Mail2FaxLogEnabled", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "Mail2FaxLogEnabled", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Mail2Fax_BuiltIn", "ClearMail2FaxLogAtStartup", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "ClearMail2FaxLogAtStartup", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Mail2Fax", "ClearMail2FaxLogAtStartup", "0", path_IniFile)
        End If

        '--------------------------------------------------------------------------------------------
        'Email --------------------------------------------------------------------------------------
        '--------------------------------------------------------------------------------------------
        Dim SMTPUseCDO As Boolean
        Dim SMTPFromAddress As String
        Dim SMTPFromName As String
        Dim SMTPPort As Integer
        Dim SMTPUseAuth As Boolean
        Dim SMTPUserLogin As String
        Dim SMTPUserPassword As String
        Dim SMTPSign As Boolean
        Dim POP3UseIMAP As Boolean
        Dim POP3Port As Integer
        Dim POP3UseSSL As Boolean
        Dim POP3Timeout As Integer
        Dim EmailReceipts_Enabled As Boolean
        Dim EmailReceipts_EmailTo As String
        Dim EmailReceipts_CC As String
        Dim EmailReceipts_BCC As String
        Dim EmailReceipts_FaxFormat As String
        Dim EmailReceipts_Filenames_Fax_Template As String
        Dim EmailReceipts_Filenames_Fax_Locale As String
        Dim EmailReceipts_Filenames_Fax_UseDatePart As Boolean
        Dim EmailReceipts_Filenames_Fax_UseTimePart As Boolean
        Dim EmailReceipts_Filenames_Audio_Template As String
        Dim EmailReceipts_Filenames_Audio_Locale As String
        Dim EmailReceipts_Filenames_Audio_UseDatePart As Boolean
        Dim EmailReceipts_Filenames_Audio_UseTimePart As Boolean

        ' Kept in a variable because the SMTPSign check below depends on it.
        SMTPUseCDO = m_INIfiles.GetPrivateProfileInt("Email", "SMTPUseCDO", 1, path_IniFile_old)
        If SMTPUseCDO Then
            m_INIfiles.WritePrivateProfileString("Email", "SMTPUseCDO", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Email", "SMTPUseCDO", "0", path_IniFile)
        End If

        ' An empty address is also passed to IsValidEmailAddress. Whatever that check decides, the
        ' key is written.
        SMTPFromAddress = m_INIfiles.ReadIni("Email", "SMTPFromAddress", "", path_IniFile_old)
        ' An address rejected by IsValidEmailAddress is written as empty instead of being kept.
        If Not IsValidEmailAddress(SMTPFromAddress) Then SMTPFromAddress = ""
        m_INIfiles.WritePrivateProfileString("Email", "SMTPFromAddress", SMTPFromAddress, path_IniFile)

        SMTPFromName = m_INIfiles.ReadIni("Email", "SMTPFromName", "SolmeNex", path_IniFile_old)
        ' An empty sender name, or the old default one, is replaced with the current default.
        If Len(SMTPFromName) = 0 Or SMTPFromName = "SolmeNex" Then SMTPFromName = "SolmeNex T.38 Console"
        m_INIfiles.WritePrivateProfileString("Email", "SMTPFromName", SMTPFromName, path_IniFile)

        ' The SMTP server is copied verbatim, with an empty default.
        m_INIfiles.WritePrivateProfileString("Email", "SMTPServer", m_INIfiles.ReadIni("Email", "SMTPServer", "", path_IniFile_old), path_IniFile)

        ' There is no upper limit, so any positive value, such as 70000, is written as read.
        SMTPPort = m_INIfiles.GetPrivateProfileInt("Email", "SMTPPort", 25, path_IniFile_old)
        ' A port below 1 becomes 25.
        If SMTPPort < 1 Then SMTPPort = 25
        m_INIfiles.WritePrivateProfileString("Email", "SMTPPort", SMTPPort.ToString, path_IniFile)

        If m_INIfiles.GetPrivateProfileInt("Email", "SMTPUseSSL", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Email", "SMTPUseSSL", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Email", "SMTPUseSSL", "0", path_IniFile)
        End If

        ' An Integer key converted to Boolean, so any nonzero value means on.
        SMTPUseAuth = m_INIfiles.GetPrivateProfileInt("Email", "SMTPUseAuth", 0, path_IniFile_old)
        SMTPUserLogin = m_INIfiles.ReadIni("Email", "SMTPUserLogin", "", path_IniFile_old)
        SMTPUserPassword = m_INIfiles.ReadIni("Email", "SMTPUserPassword", "", path_IniFile_old)
        ' Authentication without a login is turned off. The login and password are still copied as
        ' they are.
        If Len(SMTPUserLogin) = 0 Then SMTPUseAuth = False
        If SMTPUseAuth Then
            m_INIfiles.WritePrivateProfileString("Email", "SMTPUseAuth", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Email", "SMTPUseAuth", "0", path_IniFile)
        End If
        m_INIfiles.WritePrivateProfileString("Email", "SMTPUserLogin", SMTPUserLogin, path_IniFile)
        m_INIfiles.WritePrivateProfileString("Email", "SMTPUserPassword", SMTPUserPassword, path_IniFile)

        SMTPSign = m_INIfiles.GetPrivateProfileInt("Email", "SMTPSign", 0, path_IniFile_old)
        ' Signing is kept only when SMTPUseCDO is on, so SMTPUseCDO must be read before this line.
        If SMTPSign And Not SMTPUseCDO Then SMTPSign = False
        If SMTPSign Then
            m_INIfiles.WritePrivateProfileString("Email", "SMTPSign", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Email", "SMTPSign", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Email", "SMTPClearSigning", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Email", "SMTPClearSigning", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Email", "SMTPClearSigning", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Email", "SMTPLogCDO", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Email", "SMTPLogCDO", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Email", "SMTPLogCDO", "0", path_IniFile)
        End If

        ' Read before the port, so that the default port below can depend on it.
        POP3UseIMAP = m_INIfiles.GetPrivateProfileInt("Email", "POP3UseIMAP", 0, path_IniFile_old)
        If POP3UseIMAP Then
            m_INIfiles.WritePrivateProfileString("Email", "POP3UseIMAP", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Email", "POP3UseIMAP", "0", path_IniFile)
        End If

        m_INIfiles.WritePrivateProfileString("Email", "POP3Server", m_INIfiles.ReadIni("Email", "POP3Server", "", path_IniFile_old), path_IniFile)

        ' The default 0 sends a missing key into the standard port choice below. Example: no port,
        ' IMAP off and SSL on give 995.
        POP3Port = m_INIfiles.GetPrivateProfileInt("Email", "POP3Port", 0, path_IniFile_old)
        POP3UseSSL = m_INIfiles.GetPrivateProfileInt("Email", "POP3UseSSL", 0, path_IniFile_old)
        ' A missing or non-positive port gets the standard port for the protocol: IMAP 993 with
        ' SSL and 143 without, POP3 995 with SSL and 110 without.
        If POP3Port < 1 Then
            If POP3UseIMAP Then
                If POP3UseSSL Then
                    POP3Port = 993
                Else
                    POP3Port = 143
                End If
            Else
                If POP3UseSSL Then
                    POP3Port = 995
                Else
                    POP3Port = 110
                End If
            End If
        End If
        m_INIfiles.WritePrivateProfileString("Email", "POP3Port", POP3Port.ToString, path_IniFile)

        If POP3UseSSL Then
            m_INIfiles.WritePrivateProfileString("Email", "POP3UseSSL", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Email", "POP3UseSSL", "0", path_IniFile)
        End If

        m_INIfiles.WritePrivateProfileString("Email", "POP3UserLogin", m_INIfiles.ReadIni("Email", "POP3UserLogin", "", path_IniFile_old), path_IniFile)
        m_INIfiles.WritePrivateProfileString("Email", "POP3UserPassword", m_INIfiles.ReadIni("Email", "POP3UserPassword", "", path_IniFile_old), path_IniFile)

        ' Clamped to 10..60. The default when missing is 20.
        POP3Timeout = m_INIfiles.GetPrivateProfileInt("Email", "POP3Timeout", 20, path_IniFile_old)
        ' Example: 5 becomes 10 and 120 becomes 60.
        If POP3Timeout < 10 Then
            POP3Timeout = 10
        ElseIf POP3Timeout > 60 Then
            POP3Timeout = 60
        End If
        m_INIfiles.WritePrivateProfileString("Email", "POP3Timeout", POP3Timeout.ToString, path_IniFile)

        If m_INIfiles.GetPrivateProfileInt("Email", "POP3LogEnabled", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Email", "POP3LogEnabled", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Email", "POP3LogEnabled", "0", path_IniFile)
        End If

        '---
        EmailReceipts_Enabled = m_INIfiles.GetPrivateProfileInt("Email", "EmailReceiptsBuiltIn_Enabled", 0, path_IniFile_old)
        ' The source keys carry the EmailReceiptsBuiltIn_ prefix. The new keys below drop
        ' "BuiltIn" and use EmailReceipts_.
        EmailReceipts_EmailTo = m_INIfiles.ReadIni("Email", "EmailReceiptsBuiltIn_EmailTo", "", path_IniFile_old)
        ' A non-empty address list without any "@" is thrown away. Only that presence test is
        ' made.
        If Len(EmailReceipts_EmailTo) > 0 And InStr(EmailReceipts_EmailTo, "@", CompareMethod.Binary) = 0 Then
            ' Example: "team" has no "@" and is cleared. "x@y, z" is kept as it is, because only
            ' the presence of "@" is tested.
            EmailReceipts_EmailTo = ""
        End If
        EmailReceipts_CC = m_INIfiles.ReadIni("Email", "EmailReceiptsBuiltIn_CC", "", path_IniFile_old)
        If Len(EmailReceipts_CC) > 0 And InStr(EmailReceipts_CC, "@", CompareMethod.Binary) = 0 Then
            EmailReceipts_CC = ""
        End If
        EmailReceipts_BCC = m_INIfiles.ReadIni("Email", "EmailReceiptsBuiltIn_BCC", "", path_IniFile_old)
        If Len(EmailReceipts_BCC) > 0 And InStr(EmailReceipts_BCC, "@", CompareMethod.Binary) = 0 Then
            EmailReceipts_BCC = ""
        End If
        ' Receipts are turned off when no To, CC or BCC address is left.
        If Len(EmailReceipts_EmailTo) = 0 And Len(EmailReceipts_CC) = 0 And Len(EmailReceipts_BCC) = 0 Then
            EmailReceipts_Enabled = False
        End If
        If EmailReceipts_Enabled Then
            m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Enabled", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Enabled", "0", path_IniFile)
        End If
        m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_EmailTo", EmailReceipts_EmailTo, path_IniFile)
        m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_CC", EmailReceipts_CC, path_IniFile)
        m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_BCC", EmailReceipts_BCC, path_IniFile)

        If m_INIfiles.GetPrivateProfileInt("Email", "EmailReceiptsBuiltIn_AttachFax", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_AttachFax", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_AttachFax", "0", path_IniFile)
        End If

        EmailReceipts_FaxFormat = UCase(m_INIfiles.ReadIni("Email", "EmailReceiptsBuiltIn_FaxFormat", "TIFF", path_IniFile_old))
        If EmailReceipts_FaxFormat <> "TIFF" And EmailReceipts_FaxFormat <> "PDF" And EmailReceipts_FaxFormat <> "SFF" Then
            EmailReceipts_FaxFormat = "TIFF"
        End If
        m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_FaxFormat", EmailReceipts_FaxFormat, path_IniFile)

        If m_INIfiles.GetPrivateProfileInt("Email", "EmailReceiptsBuiltIn_AttachAudio", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_AttachAudio", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_AttachAudio", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Email", "EmailReceiptsBuiltIn_Filenames_Fax_UseDefault", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Filenames_Fax_UseDefault", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Filenames_Fax_UseDefault", "0", path_IniFile)
        End If

        EmailReceipts_Filenames_Fax_Template = m_INIfiles.ReadIni("Email", "EmailReceiptsBuiltIn_Filenames_Fax_Template", "FAX [%RecipientFaxNumber%] {%StartTime%} (%Status%)", path_IniFile_old)
        If EmailReceipts_Filenames_Fax_Template = "" Then EmailReceipts_Filenames_Fax_Template = "FAX [%RecipientFaxNumber%] {%StartTime%} (%Status%)"
        m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Filenames_Fax_Template", EmailReceipts_Filenames_Fax_Template, path_IniFile)

        EmailReceipts_Filenames_Fax_Locale = m_INIfiles.ReadIni("Email", "EmailReceiptsBuiltIn_Filenames_Fax_Locale", "", path_IniFile_old)
        If EmailReceipts_Filenames_Fax_Locale = "" Or Not IsCultureExists(EmailReceipts_Filenames_Fax_Locale) Then
            EmailReceipts_Filenames_Fax_Locale = System.Globalization.CultureInfo.CurrentCulture.Name
        End If
        m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Filenames_Fax_Locale", EmailReceipts_Filenames_Fax_Locale, path_IniFile)

        EmailReceipts_Filenames_Fax_UseDatePart = m_INIfiles.GetPrivateProfileInt("Email", "EmailReceiptsBuiltIn_Filenames_Fax_UseDatePart", 1, path_IniFile_old)
        EmailReceipts_Filenames_Fax_UseTimePart = m_INIfiles.GetPrivateProfileInt("Email", "EmailReceiptsBuiltIn_Filenames_Fax_UseTimePart", 1, path_IniFile_old)
        If Not EmailReceipts_Filenames_Fax_UseDatePart And Not EmailReceipts_Filenames_Fax_UseTimePart Then
            EmailReceipts_Filenames_Fax_UseDatePart = True
        End If

        m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Filenames_Fax_DateFormat", m_INIfiles.ReadIni("Email", "EmailReceiptsBuiltIn_Filenames_Fax_DateFormat", "", path_IniFile_old), path_IniFile)
        If EmailReceipts_Filenames_Fax_UseDatePart Then
            m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Filenames_Fax_UseDatePart", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Filenames_Fax_UseDatePart", "0", path_IniFile)
        End If

        m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Filenames_Fax_TimeFormat", m_INIfiles.ReadIni("Email", "EmailReceiptsBuiltIn_Filenames_Fax_TimeFormat", "", path_IniFile_old), path_IniFile)
        If EmailReceipts_Filenames_Fax_UseTimePart Then
            m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Filenames_Fax_UseTimePart", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Filenames_Fax_UseTimePart", "0", path_IniFile)
        End If

        '----------------------
        If m_INIfiles.GetPrivateProfileInt("Email", "EmailReceiptsBuiltIn_Filenames_Audio_UseDefault", 1, path_IniFile_old) Then
            ' The audio receipt file names follow the same template, locale and date/time rules as
            ' the fax receipt names above.
            m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Filenames_Audio_UseDefault", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Filenames_Audio_UseDefault", "0", path_IniFile)
        End If

        EmailReceipts_Filenames_Audio_Template = m_INIfiles.ReadIni("Email", "EmailReceiptsBuiltIn_Filenames_Audio_Template", "AUDIO [%RecipientPhoneNumber%] {%StartTime%} (%Status%)", path_IniFile_old)
        If EmailReceipts_Filenames_Audio_Template = "" Then EmailReceipts_Filenames_Audio_Template = "AUDIO [%RecipientPhoneNumber%] {%StartTime%} (%Status%)"
        m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Filenames_Audio_Template", EmailReceipts_Filenames_Audio_Template, path_IniFile)

        EmailReceipts_Filenames_Audio_Locale = m_INIfiles.ReadIni("Email", "EmailReceiptsBuiltIn_Filenames_Audio_Locale", "", path_IniFile_old)
        If EmailReceipts_Filenames_Audio_Locale = "" Or Not IsCultureExists(EmailReceipts_Filenames_Audio_Locale) Then
            EmailReceipts_Filenames_Audio_Locale = System.Globalization.CultureInfo.CurrentCulture.Name
        End If
        m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Filenames_Audio_Locale", EmailReceipts_Filenames_Audio_Locale, path_IniFile)

        EmailReceipts_Filenames_Audio_UseDatePart = m_INIfiles.GetPrivateProfileInt("Email", "EmailReceiptsBuiltIn_Filenames_Audio_UseDatePart", 1, path_IniFile_old)
        EmailReceipts_Filenames_Audio_UseTimePart = m_INIfiles.GetPrivateProfileInt("Email", "EmailReceiptsBuiltIn_Filenames_Audio_UseTimePart", 1, path_IniFile_old)
        If Not EmailReceipts_Filenames_Audio_UseDatePart And Not EmailReceipts_Filenames_Audio_UseTimePart Then
            EmailReceipts_Filenames_Audio_UseDatePart = True
        End If

        m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Filenames_Audio_DateFormat", m_INIfiles.ReadIni("Email", "EmailReceiptsBuiltIn_Filenames_Audio_DateFormat", "", path_IniFile_old), path_IniFile)
        If EmailReceipts_Filenames_Audio_UseDatePart Then
            m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Filenames_Audio_UseDatePart", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Filenames_Audio_UseDatePart", "0", path_IniFile)
        End If

        m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Filenames_Audio_TimeFormat", m_INIfiles.ReadIni("Email", "EmailReceiptsBuiltIn_Filenames_Audio_TimeFormat", "", path_IniFile_old), path_IniFile)
        If EmailReceipts_Filenames_Audio_UseTimePart Then
            m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Filenames_Audio_UseTimePart", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Email", "EmailReceipts_Filenames_Audio_UseTimePart", "0", path_IniFile)
        End If

        '--------------------------------------------------------------------------------------------
        'Notify------------------------------------------------------------------
        '--------------------------------------------------------------------------------------------

        If m_INIfiles.GetPrivateProfileInt("Notify", "FAX_RECEIVED_OK", 1, path_IniFile_old) Then
            ' Every notification flag in this section defaults to on when missing.
            m_INIfiles.WritePrivateProfileString("Notify", "FAX_RECEIVED_OK", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Notify", "FAX_RECEIVED_OK", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Notify", "FAX_RECEIVED_ERR", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Notify", "FAX_RECEIVED_ERR", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Notify", "FAX_RECEIVED_ERR", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Notify", "FAX_SENT_OK", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Notify", "FAX_SENT_OK", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Notify", "FAX_SENT_OK", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Notify", "FAX_SENT_ERR", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Notify", "FAX_SENT_ERR", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Notify", "FAX_SENT_ERR", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Notify", "AUDIO_SENT_OK", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Notify", "AUDIO_SENT_OK", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Notify", "AUDIO_SENT_OK", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Notify", "AUDIO_SENT_ERR", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Notify", "AUDIO_SENT_ERR", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Notify", "AUDIO_SENT_ERR", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Notify", "FAX_FOND_SENT_OK", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Notify", "FAX_FOND_SENT_OK", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Notify", "FAX_FOND_SENT_OK", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Notify", "FAX_FOND_SENT_ERR", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Notify", "FAX_FOND_SENT_ERR", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Notify", "FAX_FOND_SENT_ERR", "0", path_IniFile)
        End If

        '--------------------------------------------------------------------------------------------
        'Debug
        '------------------------------------------------------------------

        If m_INIfiles.GetPrivateProfileInt("Debug", "EnableRouteExtLog", 0, path_IniFile_old) Then
            ' The Enable*Log flags default to off when missing, and the Clear*AtStartup flags
            ' default to on.
            m_INIfiles.WritePrivateProfileString("Debug", "EnableRouteExtLog", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Debug", "EnableRouteExtLog", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Debug", "ClearRouteExtLogAtStartup", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Debug", "ClearRouteExtLogAtStartup", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Debug", "ClearRouteExtLogAtStartup", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Debug", "EnableRouteEmailLog", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Debug", "EnableRouteEmailLog", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Debug", "EnableRouteEmailLog", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Debug", "EnableRouteFolderLog", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Debug", "EnableRouteFolderLog", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Debug", "EnableRouteFolderLog", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Debug", "EnableRoutePrintLog", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Debug", "EnableRoutePrintLog", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Debug", "EnableRoutePrintLog", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Debug", "EnableRouteOutExtLog", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Debug", "EnableRouteOutExtLog", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Debug", "EnableRouteOutExtLog", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Debug", "ClearRouteOutExtLogAtStartup", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Debug", "ClearRouteOutExtLogAtStartup", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Debug", "ClearRouteOutExtLogAtStartup", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Debug", "EnableRouteOutEmailLog", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Debug", "EnableRouteOutEmailLog", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Debug", "EnableRouteOutEmailLog", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Debug", "EnableRouteOutFolderLog", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Debug", "EnableRouteOutFolderLog", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Debug", "EnableRouteOutFolderLog", "0", path_IniFile)
        End If

        If m_INIfiles.GetPrivateProfileInt("Debug", "EnableRouteOutPrintLog", 0, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("Debug", "EnableRouteOutPrintLog", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("Debug", "EnableRouteOutPrintLog", "0", path_IniFile)
        End If

        '------------------------------------------------------------------
        'General
        '------------------------------------------------------------------

        If m_INIfiles.GetPrivateProfileInt("General", "CheckUpdates", 1, path_IniFile_old) Then
            m_INIfiles.WritePrivateProfileString("General", "CheckUpdates", "1", path_IniFile)
        Else
            m_INIfiles.WritePrivateProfileString("General", "CheckUpdates", "0", path_IniFile)
        End If

        ' The last update check is always cleared.
        m_INIfiles.WritePrivateProfileString("General", "LastCheckForUpdate", "", path_IniFile)

        If InitStart Then
            m_INIfiles.WritePrivateProfileString("General", "InitStart", "1", path_IniFile)
        End If

        Dim HelpStyle As String

        ' Example: "help" differs in case from "Help" and is replaced with "Help", like any
        ' unknown style.
        HelpStyle = m_INIfiles.ReadIni("General", "HelpStyle", "Help", path_IniFile_old)
        ' Only the listed help styles are kept, matched case-sensitively. Anything else becomes
        ' "Help".
        Select Case HelpStyle
            Case "Communications", "Media", "BrowserTabBar", "AlternateRebar", _
                "Help", "NavbarBase", "NavBar", "InactiveNavbar"
            Case Else
                HelpStyle = "Help"
        End Select
        m_INIfiles.WritePrivateProfileString("General", "HelpStyle", HelpStyle, path_IniFile)

    End Sub

End Module
