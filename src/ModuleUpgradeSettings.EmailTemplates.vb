' Migrates email-template settings and incoming-method registry values from an older layout to a
' newer one. Two Boolean functions detect the old layout. One probes the template INI for old
' section names, and the other scans language subfolders for particular file names. They only
' read, while the two Sub routines write. The INI conversion rebuilds the new file from scratch,
' taking each value from the old file or falling back to a built-in default text. The registry
' routine deletes obsolete subkeys and renames template values under every numbered Email method
' key.
Imports System.IO
Imports System.Text

Partial Module ModuleUpgradeSettings

    ''' <summary>
    ''' Returns True when the given INI holds at least one of the three old built-in section names,
    ''' and False when it holds none of them. The FaxJobErr section is not probed because the
    ''' conversion below reads it under the same name it is written to, so its presence says nothing
    ''' about the file's age.
    ''' </summary>
    Function IsOldEmailTemplatesIni_8_3_1(ByVal path_Ini_EmailTmpl As String) As Boolean
        ' VB's Or is not short-circuiting, so all three section lookups run even after an earlier
        ' one has already matched.
        If m_INIfiles.IniSectionExists("EmailTempl_BuiltIn_IncomingFax", path_Ini_EmailTmpl) _
                        Or m_INIfiles.IniSectionExists("EmailTempl_BuiltIn_OutgoingFax", path_Ini_EmailTmpl) _
                        Or m_INIfiles.IniSectionExists("EmailTempl_BuiltIn_OutgoingAudio", path_Ini_EmailTmpl) Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Writes four sections into path_Ini_EmailTmpl: IncomingFax, OutgoingFax, OutgoingAudio and
    ''' FaxJobErr. Each gets UseDefault, its subject keys, Body and Locale. Values are read from
    ''' path_Ini_EmailTmpl_old, under BuiltIn_ section names for the first three. The two paths must
    ''' differ, because the target is deleted before the old file is read.
    ''' </summary>
    Sub ConvertEmailTemplatesIni_8_3_1_To_9_1_1(ByVal path_Ini_EmailTmpl_old As String, ByVal path_Ini_EmailTmpl As String)

        'Кладем Email шаблоны в (Locales)\EmailTempl.ini
        'UseDefault устанавливаем по значению старого шаблона

        'Удаляем старый шаблон Email шаблонов, если он существует
        Try
            ' Any exception from the delete is swallowed, and File.Delete does not throw for a
            ' missing file. If the file is locked and survives, the Exists check below skips
            ' seeding and the writes merge into the surviving file.
            File.Delete(path_Ini_EmailTmpl)
        Catch
        End Try
        'Если шаблон Email шаблонов не существует, создаем его
        If Not File.Exists(path_Ini_EmailTmpl) Then
            ' Seeding the file through a UTF-16 writer gives it a Unicode byte-order mark before
            ' any key is written. The Cyrillic defaults in the Russian branch can then be stored
            ' without loss.
            Using sWriter = New StreamWriter(path_Ini_EmailTmpl, False, Encoding.Unicode)
                ' The file starts with the first section header, so it is never empty when the
                ' profile writes begin.
                sWriter.WriteLine("[EmailTempl_IncomingFax]")
            End Using
        End If

        ' RU_version only chooses the language of the fallback texts. Both branches write
        ' identical section and key names, so any change to a key has to be made in both branches.
        If RU_version Then
            'Присвоение значения для UseDefault
            If m_INIfiles.GetPrivateProfileInt("EmailTempl_BuiltIn_IncomingFax", "UseDefault", 1, path_Ini_EmailTmpl_old) Then
                m_INIfiles.WritePrivateProfileString("EmailTempl_IncomingFax", "UseDefault", "1", path_Ini_EmailTmpl)
            Else
                m_INIfiles.WritePrivateProfileString("EmailTempl_IncomingFax", "UseDefault", "0", path_Ini_EmailTmpl)
            End If
            ' ReadIni returns the old value when the key exists and otherwise the default given
            ' here. A missing old section therefore produces the built-in subject text rather than
            ' an empty key.
            m_INIfiles.WritePrivateProfileString("EmailTempl_IncomingFax", "SubjectOK", m_INIfiles.ReadIni("EmailTempl_BuiltIn_IncomingFax", "SubjectOK", "Факс сервер %ComputerName% принял новый факс от %RemoteFaxIDOrCallerID%.", path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)
            m_INIfiles.WritePrivateProfileString("EmailTempl_IncomingFax", "SubjectErr", m_INIfiles.ReadIni("EmailTempl_BuiltIn_IncomingFax", "SubjectErr", "Факс серверу %ComputerName% не удалось принять факс от %RemoteFaxIDOrCallerID%.", path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)
            ' The body is stored on one INI line, so each CR LF pair is replaced by the two
            ' characters "\n" before writing. A private-profile value ends at the first line
            ' break, so writing raw CR LF would keep only the body's first line. Replace gives
            ' Nothing for an empty body, which would delete the key, so "" is appended. The other
            ' Body lines do the same.
            m_INIfiles.WritePrivateProfileString("EmailTempl_IncomingFax", "Body", Replace(m_INIfiles.ReadIniMultiString("EmailTempl_BuiltIn_IncomingFax", "Body", "Отправитель: %RemoteFaxID%" & vbCrLf & vbCrLf & "Caller ID: %CallerID%" & vbCrLf & "Имя получателя: %LocalFaxID%" & vbCrLf & "Страниц: %PagesReceived%" & vbCrLf & "Время начала передачи: %StartTime%" & vbCrLf & "Продолжительность передачи: %Duration%" & vbCrLf & vbCrLf & "Отправитель: %CallingParty%" & vbCrLf & "Получатель: %CalledParty%" & vbCrLf & "Скорость передачи: %BitRate%" & vbCrLf & "Коррекция ошибок: %Ecm%" & vbCrLf & "Протокол факса: %FaxProtocol%" & vbCrLf & "Разрешение факса: %Resolution%" & vbCrLf & "Состояние: %Result%" & vbCrLf, path_Ini_EmailTmpl_old), vbCrLf, "\n") & "", path_Ini_EmailTmpl)
            ' When the old file has no Locale, the name of the current culture of the process
            ' running the upgrade is stored, for example "ru-RU". The result therefore depends on
            ' the machine doing the upgrade.
            m_INIfiles.WritePrivateProfileString("EmailTempl_IncomingFax", "Locale", m_INIfiles.ReadIni("EmailTempl_BuiltIn_IncomingFax", "Locale", System.Globalization.CultureInfo.CurrentCulture.Name, path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)

            'Присвоение значения для UseDefault
            If m_INIfiles.GetPrivateProfileInt("EmailTempl_BuiltIn_OutgoingFax", "UseDefault", 1, path_Ini_EmailTmpl_old) Then
                m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingFax", "UseDefault", "1", path_Ini_EmailTmpl)
            Else
                m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingFax", "UseDefault", "0", path_Ini_EmailTmpl)
            End If
            m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingFax", "SubjectOK", m_INIfiles.ReadIni("EmailTempl_BuiltIn_OutgoingFax", "SubjectOK", "Факс успешно дослан на номер %FaxNumber%.", path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)
            m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingFax", "SubjectErr", m_INIfiles.ReadIni("EmailTempl_BuiltIn_OutgoingFax", "SubjectErr", "Не удалось отправить факс на номер %FaxNumber%.", path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)
            ' Worked example of the stored form: a body reading "Pages: %PagesTotal%" & vbCrLf &
            ' "Retries: %Retries%" & vbCrLf is written as "Pages: %PagesTotal%\nRetries:
            ' %Retries%\n". The default bodies all end in vbCrLf, so converted defaults always end
            ' with "\n".
            m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingFax", "Body", Replace(m_INIfiles.ReadIniMultiString("EmailTempl_BuiltIn_OutgoingFax", "Body", "Номер факса получателя: %FaxNumber%" & vbCrLf & "Идентификатор факса получателя: %RemoteFaxID%" & vbCrLf & vbCrLf & "E-mail отправителя: %SenderEmail%" & vbCrLf & "Идентификатор факса отправителя: %LocalFaxID%" & vbCrLf & "Компания отправителя: %FaxHeader%" & vbCrLf & vbCrLf & "Имя документа: %DocumentName%" & vbCrLf & "Страниц: %PagesTotal%" & vbCrLf & vbCrLf & "Время постановки в очередь: %SubmissionTime%" & vbCrLf & "Исходное запланированное время: %OriginalScheduledTime%" & vbCrLf & "Запланированное время: %ScheduledTime%" & vbCrLf & "Время начала передачи: %StartTime%" & vbCrLf & "Продолжительность передачи: %Duration%" & vbCrLf & "Скорость передачи: %BitRate%" & vbCrLf & "Коррекция ошибок: %Ecm%" & vbCrLf & "Протокол факса: %FaxProtocol%" & vbCrLf & "Передано страниц: %PagesTransferred%" & vbCrLf & "Разрешение факса: %Resolution%" & vbCrLf & "Имя сервера: %ComputerName%" & vbCrLf & "Состояние: %JobStatus%" & vbCrLf & "Расширенное состояние: %ExtendedStatus%" & vbCrLf & "Повторы: %Retries%" & vbCrLf, path_Ini_EmailTmpl_old), vbCrLf, "\n") & "", path_Ini_EmailTmpl)
            m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingFax", "Locale", m_INIfiles.ReadIni("EmailTempl_BuiltIn_OutgoingFax", "Locale", System.Globalization.CultureInfo.CurrentCulture.Name, path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)

            'Присвоение значения для UseDefault
            If m_INIfiles.GetPrivateProfileInt("EmailTempl_BuiltIn_OutgoingAudio", "UseDefault", 1, path_Ini_EmailTmpl_old) Then
                m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingAudio", "UseDefault", "1", path_Ini_EmailTmpl)
            Else
                m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingAudio", "UseDefault", "0", path_Ini_EmailTmpl)
            End If
            m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingAudio", "SubjectOK", m_INIfiles.ReadIni("EmailTempl_BuiltIn_OutgoingAudio", "SubjectOK", "Аудио сообщение успешно дослано на номер %PhoneNumber%.", path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)
            m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingAudio", "SubjectErr", m_INIfiles.ReadIni("EmailTempl_BuiltIn_OutgoingAudio", "SubjectErr", "Не удалось отправить аудио сообщение на номер %PhoneNumber%.", path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)
            m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingAudio", "Body", Replace(m_INIfiles.ReadIniMultiString("EmailTempl_BuiltIn_OutgoingAudio", "Body", "Номер телефона получателя: %PhoneNumber%" & vbCrLf & vbCrLf & "E-mail отправителя: %SenderEmail%" & vbCrLf & vbCrLf & "Имя аудио файла: %DocumentName%" & vbCrLf & "Длина файла WAV, сек: %WavLength%" & vbCrLf & "Частота WAV: %WavFrequency%" & vbCrLf & vbCrLf & "Время постановки в очередь: %SubmissionTime%" & vbCrLf & "Исходное запланированное время: %OriginalScheduledTime%" & vbCrLf & "Запланированное время: %ScheduledTime%" & vbCrLf & "Время начала передачи: %StartTime%" & vbCrLf & "Продолжительность передачи: %Duration%" & vbCrLf & "Имя сервера: %ComputerName%" & vbCrLf & "Состояние: %JobStatus%" & vbCrLf & "Расширенное состояние: %ExtendedStatus%" & vbCrLf & "Повторы: %Retries%" & vbCrLf, path_Ini_EmailTmpl_old), vbCrLf, "\n") & "", path_Ini_EmailTmpl)
            m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingAudio", "Locale", m_INIfiles.ReadIni("EmailTempl_BuiltIn_OutgoingAudio", "Locale", System.Globalization.CultureInfo.CurrentCulture.Name, path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)

            'Присвоение значения для UseDefault
            If m_INIfiles.GetPrivateProfileInt("EmailTempl_FaxJobErr", "UseDefault", 1, path_Ini_EmailTmpl_old) Then
                m_INIfiles.WritePrivateProfileString("EmailTempl_FaxJobErr", "UseDefault", "1", path_Ini_EmailTmpl)
            Else
                m_INIfiles.WritePrivateProfileString("EmailTempl_FaxJobErr", "UseDefault", "0", path_Ini_EmailTmpl)
            End If
            ' FaxJobErr has no SubjectOK. It has SubjectErr plus SubjectEmailBlocked, so it
            ' carries a different key set from the other sections.
            m_INIfiles.WritePrivateProfileString("EmailTempl_FaxJobErr", "SubjectErr", m_INIfiles.ReadIni("EmailTempl_FaxJobErr", "SubjectErr", "Не удалось отправить факс или аудио сообщение.", path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)
            m_INIfiles.WritePrivateProfileString("EmailTempl_FaxJobErr", "SubjectEmailBlocked", m_INIfiles.ReadIni("EmailTempl_FaxJobErr", "SubjectEmailBlocked", "Ваш e-mail адрес заблокирован.", path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)
            ' The body is flattened with the same CR LF to "\n" replacement as the other Body
            ' keys, and its default lists recipients, sender, document, time, server and status
            ' placeholders.
            m_INIfiles.WritePrivateProfileString("EmailTempl_FaxJobErr", "Body", Replace(m_INIfiles.ReadIniMultiString("EmailTempl_FaxJobErr", "Body", "Получатели: %MsgRecipients%" & vbCrLf & vbCrLf & "E-mail отправителя: %SenderEmail%" & vbCrLf & vbCrLf & "Имя документа: %DocumentName%" & vbCrLf & vbCrLf & "Время постановки в очередь: %SubmissionTime%" & vbCrLf & "Имя сервера: %ComputerName%" & vbCrLf & "Состояние: %Status%" & vbCrLf & "Комментарий: %StatusText%" & vbCrLf, path_Ini_EmailTmpl_old), vbCrLf, "\n") & "", path_Ini_EmailTmpl)
            m_INIfiles.WritePrivateProfileString("EmailTempl_FaxJobErr", "Locale", m_INIfiles.ReadIni("EmailTempl_FaxJobErr", "Locale", System.Globalization.CultureInfo.CurrentCulture.Name, path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)

        Else
            'Присвоение значения для UseDefault
            If m_INIfiles.GetPrivateProfileInt("EmailTempl_BuiltIn_IncomingFax", "UseDefault", 1, path_Ini_EmailTmpl_old) Then
                ' English branch: the same old-to-new section mapping and UseDefault normalisation
                ' as the Russian branch above, with a missing key again yielding "1".
                m_INIfiles.WritePrivateProfileString("EmailTempl_IncomingFax", "UseDefault", "1", path_Ini_EmailTmpl)
            Else
                m_INIfiles.WritePrivateProfileString("EmailTempl_IncomingFax", "UseDefault", "0", path_Ini_EmailTmpl)
            End If
            ' Only the fallback strings differ from the Russian branch. A value already present in
            ' the old file is copied unchanged whichever language is selected.
            m_INIfiles.WritePrivateProfileString("EmailTempl_IncomingFax", "SubjectOK", m_INIfiles.ReadIni("EmailTempl_BuiltIn_IncomingFax", "SubjectOK", "Fax server %ComputerName% received a new fax from %RemoteFaxIDOrCallerID%.", path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)
            m_INIfiles.WritePrivateProfileString("EmailTempl_IncomingFax", "SubjectErr", m_INIfiles.ReadIni("EmailTempl_BuiltIn_IncomingFax", "SubjectErr", "Fax server %ComputerName% failed to receive a fax from %RemoteFaxIDOrCallerID%.", path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)
            m_INIfiles.WritePrivateProfileString("EmailTempl_IncomingFax", "Body", Replace(m_INIfiles.ReadIniMultiString("EmailTempl_BuiltIn_IncomingFax", "Body", "Sender: %RemoteFaxID%" & vbCrLf & vbCrLf & "Caller ID: %CallerID%" & vbCrLf & "Recipient Name: %LocalFaxID%" & vbCrLf & "Pages: %PagesReceived%" & vbCrLf & "Transmission Start Time: %StartTime%" & vbCrLf & "Transmission Duration: %Duration%" & vbCrLf & vbCrLf & "From: %CallingParty%" & vbCrLf & "To: %CalledParty%" & vbCrLf & "Bit Rate: %BitRate%" & vbCrLf & "ECM: %Ecm%" & vbCrLf & "Fax Protocol: %FaxProtocol%" & vbCrLf & "Fax Resolution: %Resolution%" & vbCrLf & "Status: %Result%" & vbCrLf, path_Ini_EmailTmpl_old), vbCrLf, "\n") & "", path_Ini_EmailTmpl)
            m_INIfiles.WritePrivateProfileString("EmailTempl_IncomingFax", "Locale", m_INIfiles.ReadIni("EmailTempl_BuiltIn_IncomingFax", "Locale", System.Globalization.CultureInfo.CurrentCulture.Name, path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)

            'Присвоение значения для UseDefault
            If m_INIfiles.GetPrivateProfileInt("EmailTempl_BuiltIn_OutgoingFax", "UseDefault", 1, path_Ini_EmailTmpl_old) Then
                m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingFax", "UseDefault", "1", path_Ini_EmailTmpl)
            Else
                m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingFax", "UseDefault", "0", path_Ini_EmailTmpl)
            End If
            m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingFax", "SubjectOK", m_INIfiles.ReadIni("EmailTempl_BuiltIn_OutgoingFax", "SubjectOK", "Fax successfully sent to %FaxNumber%.", path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)
            m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingFax", "SubjectErr", m_INIfiles.ReadIni("EmailTempl_BuiltIn_OutgoingFax", "SubjectErr", "Failed to send fax to %FaxNumber%.", path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)
            ' The outgoing-fax default body carries the most placeholders of the four templates,
            ' and all of them are kept on one INI line after the replacement.
            m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingFax", "Body", Replace(m_INIfiles.ReadIniMultiString("EmailTempl_BuiltIn_OutgoingFax", "Body", "Recipient Fax Number: %FaxNumber%" & vbCrLf & "Recipient Fax ID: %RemoteFaxID%" & vbCrLf & vbCrLf & "Sender E-mail Address: %SenderEmail%" & vbCrLf & "Sender Fax ID: %LocalFaxID%" & vbCrLf & "Sender Company: %FaxHeader%" & vbCrLf & vbCrLf & "Document Name(s): %DocumentName%" & vbCrLf & "Pages: %PagesTotal%" & vbCrLf & vbCrLf & "Submission Time: %SubmissionTime%" & vbCrLf & "Original Scheduled Time: %OriginalScheduledTime%" & vbCrLf & "Scheduled Time: %ScheduledTime%" & vbCrLf & "Transmission Start Time: %StartTime%" & vbCrLf & "Transmission Duration: %Duration%" & vbCrLf & "Bit Rate: %BitRate%" & vbCrLf & "ECM: %Ecm%" & vbCrLf & "Fax Protocol: %FaxProtocol%" & vbCrLf & "Pages Transferred: %PagesTransferred%" & vbCrLf & "Fax Resolution: %Resolution%" & vbCrLf & "Server name: %ComputerName%" & vbCrLf & "Status: %JobStatus%" & vbCrLf & "Extended Status: %ExtendedStatus%" & vbCrLf & "Retries: %Retries%" & vbCrLf, path_Ini_EmailTmpl_old), vbCrLf, "\n") & "", path_Ini_EmailTmpl)
            m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingFax", "Locale", m_INIfiles.ReadIni("EmailTempl_BuiltIn_OutgoingFax", "Locale", System.Globalization.CultureInfo.CurrentCulture.Name, path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)

            'Присвоение значения для UseDefault
            If m_INIfiles.GetPrivateProfileInt("EmailTempl_BuiltIn_OutgoingAudio", "UseDefault", 1, path_Ini_EmailTmpl_old) Then
                m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingAudio", "UseDefault", "1", path_Ini_EmailTmpl)
            Else
                m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingAudio", "UseDefault", "0", path_Ini_EmailTmpl)
            End If
            m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingAudio", "SubjectOK", m_INIfiles.ReadIni("EmailTempl_BuiltIn_OutgoingAudio", "SubjectOK", "Audio message successfully sent to %PhoneNumber%.", path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)
            m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingAudio", "SubjectErr", m_INIfiles.ReadIni("EmailTempl_BuiltIn_OutgoingAudio", "SubjectErr", "Failed to send audio message to %PhoneNumber%.", path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)
            m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingAudio", "Body", Replace(m_INIfiles.ReadIniMultiString("EmailTempl_BuiltIn_OutgoingAudio", "Body", "Recipient Phone Number: %PhoneNumber%" & vbCrLf & vbCrLf & "Sender E-mail Address:  %SenderEmail%" & vbCrLf & vbCrLf & "Original Audio File: %DocumentName%" & vbCrLf & "WAV Length, sec: %WavLength%" & vbCrLf & "WAV Frequency: %WavFrequency%" & vbCrLf & vbCrLf & "Submission Time: %SubmissionTime%" & vbCrLf & "Original Scheduled Time: %OriginalScheduledTime%" & vbCrLf & "Scheduled Time: %ScheduledTime%" & vbCrLf & "Transmission Start Time: %StartTime%" & vbCrLf & "Transmission Duration: %Duration%" & vbCrLf & "Server name: %ComputerName%" & vbCrLf & "Status: %JobStatus%" & vbCrLf & "Extended Status: %ExtendedStatus%" & vbCrLf & "Retries: %Retries%" & vbCrLf, path_Ini_EmailTmpl_old), vbCrLf, "\n") & "", path_Ini_EmailTmpl)
            ' As in every section, Locale falls back to the current culture name when the old file
            ' lacks it.
            m_INIfiles.WritePrivateProfileString("EmailTempl_OutgoingAudio", "Locale", m_INIfiles.ReadIni("EmailTempl_BuiltIn_OutgoingAudio", "Locale", System.Globalization.CultureInfo.CurrentCulture.Name, path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)

            'Присвоение значения для UseDefault
            If m_INIfiles.GetPrivateProfileInt("EmailTempl_FaxJobErr", "UseDefault", 1, path_Ini_EmailTmpl_old) Then
                m_INIfiles.WritePrivateProfileString("EmailTempl_FaxJobErr", "UseDefault", "1", path_Ini_EmailTmpl)
            Else
                m_INIfiles.WritePrivateProfileString("EmailTempl_FaxJobErr", "UseDefault", "0", path_Ini_EmailTmpl)
            End If
            ' The English FaxJobErr defaults, like the Russian ones, are used only when the old
            ' file has no value for the key.
            m_INIfiles.WritePrivateProfileString("EmailTempl_FaxJobErr", "SubjectErr", m_INIfiles.ReadIni("EmailTempl_FaxJobErr", "SubjectErr", "Failed to send a fax or audio message.", path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)
            m_INIfiles.WritePrivateProfileString("EmailTempl_FaxJobErr", "SubjectEmailBlocked", m_INIfiles.ReadIni("EmailTempl_FaxJobErr", "SubjectEmailBlocked", "Your e-mail address has been blocked.", path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)
            m_INIfiles.WritePrivateProfileString("EmailTempl_FaxJobErr", "Body", Replace(m_INIfiles.ReadIniMultiString("EmailTempl_FaxJobErr", "Body", "Recipient(s): %MsgRecipients%" & vbCrLf & vbCrLf & "Sender E-mail Address: %SenderEmail%" & vbCrLf & vbCrLf & "Document Name(s): %DocumentName%" & vbCrLf & vbCrLf & "Submission Time: %SubmissionTime%" & vbCrLf & "Server name: %ComputerName%" & vbCrLf & "Status: %Status%" & vbCrLf & "Description: %StatusText%" & vbCrLf, path_Ini_EmailTmpl_old), vbCrLf, "\n") & "", path_Ini_EmailTmpl)
            m_INIfiles.WritePrivateProfileString("EmailTempl_FaxJobErr", "Locale", m_INIfiles.ReadIni("EmailTempl_FaxJobErr", "Locale", System.Globalization.CultureInfo.CurrentCulture.Name, path_Ini_EmailTmpl_old), path_Ini_EmailTmpl)

        End If

    End Sub


    ''' <summary>
    ''' Looks one level down only: it scans each immediate subfolder of path_LanguageFiles, not the
    ''' folder itself and not deeper levels. It returns True at the first file whose name is one of
    ''' three names. Directory.GetDirectories throws when the folder does not exist, and nothing
    ''' here catches that.
    ''' </summary>
    Function IsOldLanguageFiles_8_3_1(ByVal path_LanguageFiles As String) As Boolean
        For Each LangDir As String In Directory.GetDirectories(path_LanguageFiles)
            For Each LangFile As String In Directory.GetFiles(LangDir)
                ' GetFileName strips the folder part, so only the bare file name is compared, as
                ' an exact string match against each Case.
                Select Case Path.GetFileName(LangFile)
                    Case "T38setup.ini"
                        Return True
                    Case "FVBackup.ini"
                        Return True
                    Case "Manager.ini"
                        Return True
                End Select
            Next
        Next
        ' Reached when no subfolder contains any of the three names, including when there are no
        ' subfolders or they are all empty.
        Return False
    End Function


    ''' <summary>
    ''' Prepares the IncomingMethods registry tree, then renames the IncomingFaxBuiltIn_* template
    ''' values of every numbered Email method to IncomingFax_* names. Access is granted before any
    ''' deletion or rename, so those steps run against the adjusted key.
    ''' </summary>
    Sub ConvertIncomingMethods_8_3_1_To_9_1_1()
        'Включение полного доступа к ключам реестра для этой задачи
        DoFullAccessRegistryEntry("MACHINE\SOFTWARE\SolmeNex\T38Console\IncomingMethods")

        'Дополнительные удаления устаревших ключей
        SHDeleteKey(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Console\IncomingMethods\EmailMS")
        ' SHDeleteKey removes a key together with all its subkeys. Its return value is ignored, so
        ' a subkey that is already absent does not stop the routine.
        SHDeleteKey(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Console\IncomingMethods\FolderMS")
        SHDeleteKey(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Console\IncomingMethods\PrintingMS")

        ' Val parses only the leading numeric part of the text, so a missing value (default "0")
        ' or a non-numeric one gives 0. The Double result is converted to Integer, so "3" leads to
        ' method keys 1, 2 and 3.
        Dim max_id As Integer = Val(GetRegValue(HKEY_LOCAL_MACHINE, "SOFTWARE\SolmeNex\T38Console\IncomingMethods\Email", "MaxID", "0", False, True))
        ' A MaxID of zero or less leaves every Email method key untouched.
        If max_id > 0 Then
            For i = 1 To max_id
                ' Each method lives under a subkey named by its number, for example
                ' ...\IncomingMethods\Email\2, with template values in its Templates child.
                Dim regkey As String = "SOFTWARE\SolmeNex\T38Console\IncomingMethods\Email\" & i.ToString
                Dim regkey_templates As String = regkey & "\Templates"
                ' UseDefault is renamed through the DWORD variant because it is numeric. The four
                ' following values use the string rename.
                RenameRegValueDWORD(HKEY_LOCAL_MACHINE, regkey_templates, "IncomingFaxBuiltIn_UseDefault", "IncomingFax_UseDefault", False, True)
                RenameRegValue(HKEY_LOCAL_MACHINE, regkey_templates, "IncomingFaxBuiltIn_SubjectOK", "IncomingFax_SubjectOK", False, True)
                RenameRegValue(HKEY_LOCAL_MACHINE, regkey_templates, "IncomingFaxBuiltIn_SubjectErr", "IncomingFax_SubjectErr", False, True)
                RenameRegValue(HKEY_LOCAL_MACHINE, regkey_templates, "IncomingFaxBuiltIn_Body", "IncomingFax_Body", False, True)
                ' Only these five IncomingFax value names are renamed. Any other value in the
                ' Templates key is left as it is.
                RenameRegValue(HKEY_LOCAL_MACHINE, regkey_templates, "IncomingFaxBuiltIn_Locale", "IncomingFax_Locale", False, True)
            Next
        End If

    End Sub


End Module
