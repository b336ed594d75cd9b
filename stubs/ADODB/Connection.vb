' Stand-in for ADO's Connection (ADODB.Connection) over SQLite (Mono.Data.Sqlite): the Data Source
' file of the Jet or ACE connection string is a SQLite database, and Execute runs Jet SQL on it
' after JetSql has translated what SQLite reads differently.

Namespace ADODB

    <System.Runtime.InteropServices.ProgId("ADODB.Connection")>
    Public Class Connection

        Private m_db As SqliteConnection
        Private m_trans As SqliteTransaction

        ''' <summary>
        ''' Opens the Data Source file. Only the Jet 4.0 and ACE 12.0 providers are known. A missing
        ''' file or one that is not a database raises, as Jet does. The password is not used.
        ''' </summary>
        Public Sub Open(ByVal ConnectionString As String)
            If m_db IsNot Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is open.")
            Dim cs As New System.Data.Common.DbConnectionStringBuilder()
            cs.ConnectionString = ConnectionString
            Dim provider As String = If(cs.ContainsKey("Provider"), CStr(cs("Provider")), "")
            If Not provider.StartsWith("Microsoft.Jet.OLEDB.", StringComparison.OrdinalIgnoreCase) AndAlso Not provider.StartsWith("Microsoft.ACE.OLEDB.", StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Provider cannot be found: " & provider)
            End If
            Dim file As String = If(cs.ContainsKey("Data Source"), CStr(cs("Data Source")), "")
            If Not IO.File.Exists(file) Then Throw New IO.FileNotFoundException("Could not find file '" & file & "'.", file)

            JetSql.RegisterFunctions()
            Dim db As New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = file, .FailIfMissing = True}.ToString())
            Try
                db.Open()
                ' Reading the schema fails at once on a file that is not a SQLite database.
                Using cmd As SqliteCommand = db.CreateCommand()
                    cmd.CommandText = "SELECT count(*) FROM sqlite_master"
                    cmd.ExecuteScalar()
                End Using
            Catch
                db.Dispose()
                Throw
            End Try
            m_db = db
        End Sub

        ''' <summary>
        ''' Closes the file; an open transaction is rolled back. Closing a closed connection raises.
        ''' </summary>
        Public Sub Close()
            Dim db As SqliteConnection = Database
            If m_trans IsNot Nothing Then
                m_trans.Rollback()
                m_trans = Nothing
            End If
            db.Dispose()
            m_db = Nothing
        End Sub

        Public Sub BeginTrans()
            If m_trans IsNot Nothing Then Throw New InvalidOperationException("A transaction is already open.")
            m_trans = Database.BeginTransaction()
        End Sub

        Public Sub CommitTrans()
            If m_trans Is Nothing Then Throw New InvalidOperationException("No transaction is active.")
            m_trans.Commit()
            m_trans = Nothing
        End Sub

        Public Sub RollbackTrans()
            If m_trans Is Nothing Then Throw New InvalidOperationException("No transaction is active.")
            m_trans.Rollback()
            m_trans = Nothing
        End Sub

        ''' <summary>
        ''' Runs one Jet SQL statement that returns no rows.
        ''' </summary>
        Public Sub Execute(ByVal CommandText As String)
            Using cmd As SqliteCommand = NewCommand(JetSql.Translate(CommandText))
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' The open SQLite connection; raises when closed, as ADO does.
        ''' </summary>
        Friend ReadOnly Property Database As SqliteConnection
            Get
                If m_db Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
                Return m_db
            End Get
        End Property

        ''' <summary>
        ''' A command on this connection, inside its open transaction if there is one.
        ''' </summary>
        Friend Function NewCommand(ByVal sql As String) As SqliteCommand
            Dim cmd As SqliteCommand = Database.CreateCommand()
            cmd.CommandText = sql
            If m_trans IsNot Nothing Then cmd.Transaction = m_trans
            Return cmd
        End Function

    End Class

End Namespace
