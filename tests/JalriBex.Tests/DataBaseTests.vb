' Restoring and upgrading the console database: ModuleDataBase runs through the ADODB/ADOX
' stand-ins on SQLite files made here in the shapes of the old versions.
Public Class DataBaseTests
    Implements IDisposable

    ''' <summary>
    ''' Order matters: MakeDb adds columns by a version's index in this array, so a later version
    ''' has every column an earlier one has.
    ''' </summary>
    Private Shared ReadOnly Versions As String() = {"5.2.1", "5.4.1", "7.1.1", "7.4.1", "7.5.1"}

    ' Action_SetAccess creates these keys in Mono's registry; those it added are removed again.
    Private Shared ReadOnly RegKeys As String() = {"SOFTWARE\SolmeNex", "SOFTWARE\SolmeNex\T38Console", "SOFTWARE\SolmeNex\T38Console\IncomingMethods", "SOFTWARE\SolmeNex\T38Console\OutgoingMethods", "SOFTWARE\SolmeNex\T38Console\Mail2Fax"}
    ''' <summary>
    ''' Read once per test instance, because xUnit makes a new instance for each test; Dispose
    ''' deletes only the keys this shows as absent.
    ''' </summary>
    Private ReadOnly keysBefore As Boolean() = Array.ConvertAll(RegKeys, Function(k) Microsoft.Win32.Registry.LocalMachine.OpenSubKey(k) IsNot Nothing)

    ''' <summary>
    ''' Each test instance gets its own folder, deleted in Dispose.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "jalribex-db-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly savedApp As String = ModuleAppSettings.path_App
    Private ReadOnly savedAppData As String = ModuleAppSettings.path_AppData

    ''' <summary>
    ''' This lists every fax_file tagged with its table and ordered by table and then id, so rows
    ''' come out as "inbox|1|…" in the same order as PathRows.
    ''' </summary>
    Private Const PathQuery As String = "SELECT 'inbox', id, fax_file FROM inbox UNION ALL SELECT 'mailout', id, fax_file FROM mailout UNION ALL SELECT 'outbox', id, fax_file FROM outbox ORDER BY 1, 2"

    Public Sub New()
        Directory.CreateDirectory(root)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The module's connection is closed first so the database files are released before root
        ' is deleted.
        ModuleDataBase.DataBaseDisConnect()
        ModuleAppSettings.path_App = savedApp
        ModuleAppSettings.path_AppData = savedAppData
        ModuleWizard.params = New ModuleWizard.WizardOptions()
        ' Deepest first, and only while empty: other tests on this machine may be using the keys.
        For i As Integer = RegKeys.Length - 1 To 0 Step -1
            Using k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegKeys(i))
                If keysBefore(i) OrElse k Is Nothing OrElse k.SubKeyCount > 0 OrElse k.ValueCount > 0 Then Continue For
            End Using
            ' With False, a key that has already gone raises no exception.
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKey(RegKeys(i), False)
        Next
        ' Unlike the sandbox, this delete is not wrapped, so a failure makes the test fail.
        Directory.Delete(root, True)
    End Sub

    ''' <summary>
    ''' Runs SQL on a SQLite file (made if missing); the rows of its queries come back as "a|b|c".
    ''' </summary>
    Private Shared Function Sql(ByVal file As String, ByVal text As String) As List(Of String)
        Dim rows As New List(Of String)
        ' The SQLite file is created if missing, which MakeDb relies on for a new database.
        Using db As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & file)
            db.Open()
            Using cmd As Mono.Data.Sqlite.SqliteCommand = db.CreateCommand()
                cmd.CommandText = text
                Using rd As Mono.Data.Sqlite.SqliteDataReader = cmd.ExecuteReader()
                    ' NextResult moves to each following statement's results, so one call collects
                    ' the rows of several queries, as Shape needs; statements with no result set
                    ' add nothing.
                    Do
                        While rd.Read()
                            Dim cells(rd.FieldCount - 1) As String
                            For i As Integer = 0 To rd.FieldCount - 1
                                ' Convert.ToString turns DBNull into an empty string, so empty
                                ' cells show as nothing between the bars.
                                cells(i) = Convert.ToString(rd(i))
                            Next
                            rows.Add(String.Join("|", cells))
                        End While
                    Loop While rd.NextResult()
                End Using
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>
    ''' Makes a solmenex.mdb in the shape of an old version: 5.2.1 has no mail_cc, 5.4.1 no
    ''' fax_on_demand, 7.1.1 no outbox.receipt_mailto, 7.4.1 no wav_sec; 7.5.1 is current.
    ''' </summary>
    Private Shared Sub MakeDb(ByVal file As String, ByVal version As String)
        ' An unknown version gets index -1, so every check below is false and it gets the 5.2.1
        ' shape.
        Dim versionIndex As Integer = Array.IndexOf(Versions, version)
        Dim inbox As String = "id INTEGER PRIMARY KEY, fax_file VARCHAR(255), route_to_mail TEXT, mail_format VARCHAR(3), save_to_folder TEXT, save_format VARCHAR(3), print_to TEXT"
        Dim mailout As String = "id INTEGER PRIMARY KEY, fax_file VARCHAR(255), mail_format VARCHAR(3), fax_priority VARCHAR(6)"
        Dim outbox As String = "id INTEGER PRIMARY KEY, fax_file VARCHAR(255)"
        ' mail_cc and mail_bcc appear from 5.4.1 (index 1) on.
        If versionIndex >= 1 Then inbox &= ", mail_cc TEXT, mail_bcc TEXT" : mailout &= ", route_to_mail TEXT, mail_cc TEXT, mail_bcc TEXT"
        If versionIndex >= 3 Then outbox &= ", receipt_mailto TEXT, receipt_cc TEXT, receipt_bcc TEXT, receipt_format VARCHAR(3)"
        If versionIndex >= 4 Then outbox &= ", wav_sec VARCHAR(10), wav_freq VARCHAR(11)" : mailout &= ", wav_sec VARCHAR(10), wav_freq VARCHAR(11)"
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        ' fax_on_demand exists only from 7.1.1 (index 2) on. The rows mix cases (Fax, FaxOut), a
        ' "faxes" folder that is not a marker, a mailout path and a bare "d.tif", to test which
        ' paths the code re-roots.
        Sql(file, "CREATE TABLE inbox (" & inbox & "); CREATE TABLE mailout (" & mailout & "); CREATE TABLE outbox (" & outbox & ");" &
            If(versionIndex >= 2, "CREATE TABLE fax_on_demand (ID INTEGER PRIMARY KEY AUTOINCREMENT, fax_file VARCHAR(255));", "") &
            "INSERT INTO inbox (id, fax_file) VALUES (1, 'D:\Old\fax\a.tif'), (2, 'D:\Old\Fax\sub\e.tif'), (3, 'D:\Old\faxes\f.tif');" &
            "INSERT INTO mailout (id, fax_file) VALUES (1, 'D:\Old\faxout\m.tif');" &
            "INSERT INTO outbox (id, fax_file) VALUES (1, 'D:\Old\faxout\b.tif'), (2, 'D:\Old\audioout\c.wav'), (3, 'D:\Old\FaxOut\d.tif'), (4, 'd.tif');")
    End Sub

    ''' <summary>
    ''' The rows MakeDb writes, as PathQuery reads them, with the part before each marker folder
    ''' (fax\, faxout\, audioout\) replaced by the given prefix.
    ''' </summary>
    Private Shared Function PathRows(ByVal fax As String, ByVal faxout As String, ByVal audioout As String) As List(Of String)
        ' Inbox rows 1 and 2 get the fax prefix (the marker matches either case), row 3 keeps its
        ' "faxes" path, the mailout row never changes, and outbox rows 1 and 3 take faxout, 2
        ' takes audioout and 4 stays bare. For example, a prefix "X\" gives "inbox|1|X\fax\a.tif".
        Return New List(Of String) From {"inbox|1|" & fax & "fax\a.tif", "inbox|2|" & fax & "Fax\sub\e.tif", "inbox|3|D:\Old\faxes\f.tif",
            "mailout|1|D:\Old\faxout\m.tif",
            "outbox|1|" & faxout & "faxout\b.tif", "outbox|2|" & audioout & "audioout\c.wav", "outbox|3|" & faxout & "FaxOut\d.tif", "outbox|4|d.tif"}
    End Function

    ''' <summary>
    ''' The user tables and each one's columns with their types, for inbox, mailout and outbox.
    ''' </summary>
    Private Shared Function Shape(ByVal file As String) As List(Of String)
        ' The first row lists all user tables in name order, separated by spaces; each following
        ' row is "table|column|type" for inbox, mailout and outbox, sorted, so comparing two files
        ' checks both the table list and the columns.
        Return Sql(file, "SELECT group_concat(name, ' ') FROM (SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' ORDER BY name);" &
            "SELECT m.name, p.name, p.type FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.name IN ('inbox', 'mailout', 'outbox') ORDER BY 1, 2")
    End Function

    <Fact>
    Public Sub Action_Restore_Database_Upgrades521Backup_AndReRootsItsFilePaths()
        Dim backup As String = Path.Combine(root, "backup")
        ' The backup is in the oldest shape, and reference.db is the current shape the result must
        ' match.
        MakeDb(Path.Combine(backup, "solmenex.mdb"), "5.2.1")
        MakeDb(Path.Combine(root, "reference.db"), "7.5.1")
        ModuleAppSettings.path_AppData = Path.Combine(root, "data")
        ModuleWizard.params.m_restore.m_folder = backup
        ModuleWizard.params.m_restore.m_restore_Database = True

        ModuleWizard.Action_Restore()

        ' On Linux "log\solmenex.mdb" is one file name directly inside the data folder.
        Dim db As String = Path.Combine(ModuleAppSettings.path_AppData, "log\solmenex.mdb")
        Assert.Equal(Shape(Path.Combine(root, "reference.db")), Shape(db))
        ' The prefix ends with a backslash, so rows become the data folder, a backslash, then
        ' "fax\a.tif" and so on.
        Dim data As String = ModuleAppSettings.path_AppData & "\"
        Assert.Equal(PathRows(data, data, data), Sql(db, PathQuery))
        ' fax_on_demand as the code defines it, numbering its rows itself.
        Assert.Equal("Call_ID ID bit_rate call_party_a call_party_b end_datetime error_correcting_mode far_ident fax_file fax_protocol header_info local_ident pages_in_file pages_transferred rezalt start_datetime x_resolution y_resolution",
                     Sql(db, "SELECT group_concat(name, ' ') FROM (SELECT name FROM pragma_table_info('fax_on_demand') ORDER BY name)")(0))
        ' The insert gives no ID, and the table numbers the first row 1 by itself.
        Assert.Equal({"1|q.tif"}, Sql(db, "INSERT INTO fax_on_demand (fax_file) VALUES ('q.tif'); SELECT ID, fax_file FROM fax_on_demand"))
        ModuleDataBase.DataBaseConnect()
        ' After the restore both version checks report the current values.
        Assert.Equal("5.5.1", ModuleDataBase.GetBDVersionOld())
        Assert.Equal("7.5.1", ModuleDataBase.GetBDVersion())
    End Sub

    <Theory>
    <InlineData("5.2.1", "5.2.1", "7.1.1")>
    <InlineData("5.4.1", "5.4.1", "7.1.1")>
    <InlineData("7.1.1", "5.5.1", "7.1.1")>
    <InlineData("7.4.1", "5.5.1", "7.4.1")>
    <InlineData("7.5.1", "5.5.1", "7.5.1")>
    Public Sub BDVersion_TellsEachOldShape_AndUpdatesBringItToTheCurrentOne(ByVal made As String, ByVal oldVersion As String, ByVal version As String)
        ModuleAppSettings.path_AppData = Path.Combine(root, "data")
        Dim db As String = Path.Combine(ModuleAppSettings.path_AppData, "log\solmenex.mdb")
        MakeDb(db, made)
        MakeDb(Path.Combine(root, "reference.db"), "7.5.1")

        ModuleDataBase.DataBaseConnect()
        Assert.Equal(oldVersion, ModuleDataBase.GetBDVersionOld())
        ModuleDataBase.UpdateBDOld(oldVersion)
        Assert.Equal(version, ModuleDataBase.GetBDVersion())
        ModuleDataBase.UpdateBD(version)
        Assert.Equal("5.5.1", ModuleDataBase.GetBDVersionOld())
        Assert.Equal("7.5.1", ModuleDataBase.GetBDVersion())
        ' The module's connection is closed before Sql opens the file on its own connection.
        ModuleDataBase.DataBaseDisConnect()

        Assert.Equal(Shape(Path.Combine(root, "reference.db")), Shape(db))
        ' Version updates alone leave every stored path as it was, with the D:\Old\ prefix.
        Assert.Equal(PathRows("D:\Old\", "D:\Old\", "D:\Old\"), Sql(db, PathQuery))
    End Sub

    <Fact>
    Public Sub FilePaths_CorrectReRootsAtTheDataFolder_DownGradeMakesThemRelative_OnTheInstallFolderDatabase()
        ' A quote in the data folder must survive the SQL literal the code builds.
        ModuleAppSettings.path_App = Path.Combine(root, "app")
        ModuleAppSettings.path_AppData = Path.Combine(root, "it's data")
        Dim appDb As String = Path.Combine(ModuleAppSettings.path_App, "log\solmenex.mdb")
        Dim dataDb As String = Path.Combine(ModuleAppSettings.path_AppData, "log\solmenex.mdb")
        ' The install-folder database and the data-folder database have different shapes, so the
        ' checks can show which one each call touched.
        MakeDb(appDb, "7.4.1")
        MakeDb(dataDb, "7.5.1")
        Dim data As String = ModuleAppSettings.path_AppData & "\"

        ' DataBaseConnect_old opens the install-folder database, as the 7.4.1 version read next
        ' confirms.
        ModuleDataBase.DataBaseConnect_old()
        Assert.Equal("7.4.1", ModuleDataBase.GetBDVersion())
        ModuleDataBase.CorrectBDFilePaths()
        Assert.Equal(PathRows(data, data, data), Sql(appDb, PathQuery))
        ' After the downgrade the fax and faxout paths are left relative ("fax\a.tif",
        ' "faxout\b.tif"), while the audioout path keeps the data-folder prefix.
        ModuleDataBase.DownGradeBDFilePaths()
        Assert.Equal(PathRows("", "", data), Sql(appDb, PathQuery))
        ModuleDataBase.DataBaseDisConnect()

        ' The data-folder database is never touched: its paths still carry D:\Old\.
        Assert.Equal(PathRows("D:\Old\", "D:\Old\", "D:\Old\"), Sql(dataDb, PathQuery))
    End Sub

End Class
