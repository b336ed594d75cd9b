Module ModuleAppSettings

    ''' <summary>
    ''' The console's install folder, where License.dll is. Empty when no installation was found,
    ''' which sends the welcome page to the cannot-continue page.
    ''' </summary>
    Public path_App As String = ""

    ''' <summary>
    ''' The console's data folder: settings.ini, EmailTemplates.ini, Language, log\solmenex.mdb,
    ''' fax, faxout and audioout.
    ''' </summary>
    Public path_AppData As String = ""

    ''' <summary>
    ''' The wizard's language folder and file. An empty folder keeps the English texts.
    ''' </summary>
    Public path_LanguageFolder As String = ""
    Public path_Language As String = ""

    ''' <summary>
    ''' The installed version in the "9.1.1" form, and its first number.
    ''' </summary>
    Public app_Version As String = ""
    Public app_VersionMajor As Integer = 0

    Public sys_WinVista As Boolean = True
    Public RU_version As Boolean = False

    ''' <summary>
    ''' Reads T38Console.ini beside the executable, the file the console's installer writes. A
    ''' missing file, or an install folder that does not exist, leaves path_App empty.
    ''' </summary>
    Public Sub LoadIniSettings()

        Dim path_Settings As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ModuleAppSettings).Assembly.Location), "T38Console.ini")
        Dim language As String

        path_App = m_INIfiles.ReadIni("T38Console", "InstallPath", "", path_Settings)
        If path_App <> "" AndAlso Not IO.Directory.Exists(path_App) Then path_App = ""

        ' The data folder defaults to the install folder.
        path_AppData = m_INIfiles.ReadIni("T38Console", "DataPath", path_App, path_Settings)

        app_Version = m_INIfiles.ReadIni("T38Console", "Version", "", path_Settings)
        app_VersionMajor = Val(Split(app_Version, ".")(0))

        ' Vista and later use the templates with the header; only an older Windows uses the
        ' NoVista ones.
        sys_WinVista = Not (Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version.Major < 6)

        ' The language is a culture name, such as ru-RU, naming a folder under Language. English
        ' needs no folder.
        language = m_INIfiles.ReadIni("T38Console", "Language", "", path_Settings)
        path_LanguageFolder = ""
        path_Language = ""
        RU_version = False
        If language <> "" AndAlso IsCultureExists(language) Then
            RU_version = (New Globalization.CultureInfo(language).TwoLetterISOLanguageName = "ru")
            If IO.Directory.Exists(IO.Path.Combine(path_AppData, "Language", language)) Then
                path_LanguageFolder = IO.Path.Combine(path_AppData, "Language", language)
                path_Language = IO.Path.Combine(path_LanguageFolder, "T38Backup.ini")
            End If
        End If

    End Sub

End Module
