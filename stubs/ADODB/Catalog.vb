' Stand-in for ADOX's Catalog (ADOX.Catalog) and its Tables collection over SQLite: the tables are
' read from the schema of the database the ActiveConnection (an ADODB.Connection stand-in) opened.

Namespace ADOX

    <System.Runtime.InteropServices.ProgId("ADOX.Catalog")>
    Public Class Catalog

        Private m_conn As ADODB.Connection
        Private m_tables As Tables

        ''' <summary>
        ''' The open connection the catalog works on. A closed connection raises, as in ADOX.
        ''' </summary>
        Public Property ActiveConnection As Object
            Get
                Return m_conn
            End Get
            Set(ByVal value As Object)
                Dim conn As ADODB.Connection = CType(value, ADODB.Connection)
                conn.Database.ToString() ' raises when the connection is closed
                m_conn = conn
                m_tables = Nothing
            End Set
        End Property

        ''' <summary>
        ''' Tables and views as they are when first asked for.
        ''' </summary>
        Public ReadOnly Property Tables As Tables
            Get
                If m_tables Is Nothing Then m_tables = New Tables(Me)
                Return m_tables
            End Get
        End Property

        Friend ReadOnly Property Connection As ADODB.Connection
            Get
                If m_conn Is Nothing Then Throw New InvalidOperationException("The catalog has no ActiveConnection.")
                Return m_conn
            End Get
        End Property

        ''' <summary>
        ''' Runs one SQL statement of the catalog's own (no Jet translation).
        ''' </summary>
        Friend Sub Run(ByVal sql As String)
            Using cmd As SqliteCommand = Connection.NewCommand(sql)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' A name as a SQLite identifier.
        ''' </summary>
        Friend Shared Function Quote(ByVal name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function

    End Class

    Public Class Tables
        Implements IEnumerable

        Private ReadOnly m_cat As Catalog
        Private ReadOnly m_list As New List(Of Table)

        Friend Sub New(ByVal cat As Catalog)
            m_cat = cat
            Using cmd As SqliteCommand = cat.Connection.NewCommand("SELECT name, type FROM sqlite_master WHERE type IN ('table', 'view') ORDER BY name")
                Using rd As SqliteDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        Dim name As String = rd.GetString(0)
                        Dim type As String = "TABLE"
                        If rd.GetString(1) = "view" Then
                            type = "VIEW"
                        ElseIf name.StartsWith("sqlite_", StringComparison.OrdinalIgnoreCase) Then
                            type = "SYSTEM TABLE"
                        End If
                        m_list.Add(New Table(cat, name, type))
                    End While
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The table of that name (names match without regard to case, as in Jet); raises when absent.
        ''' </summary>
        Public Function Item(ByVal name As String) As Table
            For Each t As Table In m_list
                If String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase) Then Return t
            Next
            Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & name)
        End Function

        ''' <summary>
        ''' Creates a new table with its columns and keys in the database.
        ''' </summary>
        Public Sub Append(ByVal table As Object)
            Dim t As Table = CType(table, Table)
            t.Create(m_cat)
            m_list.Add(t)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_list.ToArray().GetEnumerator()
        End Function

    End Class

End Namespace
