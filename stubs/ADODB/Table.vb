' Stand-in for ADOX's Table (ADOX.Table) with its Columns and Keys collections over SQLite. A
' table read from a Catalog changes the database at once (ALTER TABLE ADD / DROP COLUMN); a new
' one collects its columns and keys until Catalog.Tables.Append creates it.

Namespace ADOX

    <System.Runtime.InteropServices.ProgId("ADOX.Table")>
    Public Class Table

        Private m_name As String = ""
        Private ReadOnly m_type As String = "TABLE"
        Private m_columns As Columns
        Private ReadOnly m_keys As New Keys(Me)

        ''' <summary>
        ''' The catalog holding the table; Nothing until the table is appended to one.
        ''' </summary>
        Friend Owner As Catalog

        Public Sub New()
        End Sub

        Friend Sub New(ByVal cat As Catalog, ByVal name As String, ByVal type As String)
            Owner = cat
            m_name = name
            m_type = type
        End Sub

        Public Property Name As String
            Get
                Return m_name
            End Get
            Set(ByVal value As String)
                If Owner IsNot Nothing Then Owner.Run("ALTER TABLE " & Catalog.Quote(m_name) & " RENAME TO " & Catalog.Quote(value))
                m_name = value
            End Set
        End Property

        ''' <summary>
        ''' "TABLE" for a user table, "SYSTEM TABLE" for SQLite's own, "VIEW" for a view.
        ''' </summary>
        Public ReadOnly Property Type As String
            Get
                Return m_type
            End Get
        End Property

        Public ReadOnly Property Columns As Columns
            Get
                If m_columns Is Nothing Then m_columns = New Columns(Me)
                Return m_columns
            End Get
        End Property

        Public ReadOnly Property Keys As Keys
            Get
                Return m_keys
            End Get
        End Property

        ''' <summary>
        ''' CREATE TABLE with the collected columns and keys. An AutoIncrement column becomes SQLite's
        ''' INTEGER PRIMARY KEY AUTOINCREMENT, which stands for the primary key on that column.
        ''' </summary>
        Friend Sub Create(ByVal cat As Catalog)
            If Owner IsNot Nothing Then Throw New InvalidOperationException("The table " & m_name & " is already in a catalog.")
            Dim parts As New List(Of String)
            Dim autoColumn As String = Nothing
            For Each c As Column In Columns
                If c.AutoIncrement Then
                    If c.Type <> 3 OrElse autoColumn IsNot Nothing Then Throw New NotSupportedException("AutoIncrement is supported on one adInteger column: " & c.Name)
                    autoColumn = c.Name
                    parts.Add(Catalog.Quote(c.Name) & " INTEGER PRIMARY KEY AUTOINCREMENT")
                Else
                    parts.Add(c.Definition())
                End If
            Next
            For Each k As Key In m_keys.List
                If k.Type = 1 AndAlso autoColumn IsNot Nothing Then
                    If Not String.Equals(k.Column, autoColumn, StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException("The primary key must be the AutoIncrement column " & autoColumn)
                Else
                    parts.Add("CONSTRAINT " & Catalog.Quote(k.Name) & If(k.Type = 1, " PRIMARY KEY (", " UNIQUE (") & Catalog.Quote(k.Column) & ")")
                End If
            Next
            cat.Run("CREATE TABLE " & Catalog.Quote(m_name) & " (" & String.Join(", ", parts) & ")")
            Owner = cat
            For Each c As Column In Columns
                c.ParentCatalog = cat
            Next
        End Sub

    End Class

    Public Class Columns
        Implements IEnumerable

        Private ReadOnly m_table As Table
        Private ReadOnly m_list As New List(Of Column)

        ''' <summary>
        ''' A table from the catalog lists the columns SQLite reports for it.
        ''' </summary>
        Friend Sub New(ByVal table As Table)
            m_table = table
            If table.Owner Is Nothing Then Return
            Using cmd As SqliteCommand = table.Owner.Connection.NewCommand("PRAGMA table_info(" & Catalog.Quote(table.Name) & ")")
                Using rd As SqliteDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        m_list.Add(New Column(table.Owner, CStr(rd("name")), CStr(rd("type")), CLng(rd("notnull")) <> 0, CLng(rd("pk")) <> 0))
                    End While
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Adds a column. The Column object's own Type and DefinedSize are used, as in ADOX.
        ''' </summary>
        Public Sub Append(ByVal item As Object, Optional ByVal type As Integer = 202)
            Dim c As Column = CType(item, Column)
            If Find(c.Name) IsNot Nothing Then Throw New ArgumentException("A column named " & c.Name & " already exists in " & m_table.Name)
            If m_table.Owner IsNot Nothing Then
                If c.AutoIncrement Then Throw New NotSupportedException("SQLite cannot add an AutoIncrement column to an existing table.")
                m_table.Owner.Run("ALTER TABLE " & Catalog.Quote(m_table.Name) & " ADD COLUMN " & c.Definition())
                c.ParentCatalog = m_table.Owner
            End If
            m_list.Add(c)
        End Sub

        ''' <summary>
        ''' Drops a column; raises when the table has no such column.
        ''' </summary>
        Public Sub Delete(ByVal name As String)
            Dim c As Column = Find(name)
            If c Is Nothing Then Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & name)
            If m_table.Owner IsNot Nothing Then m_table.Owner.Run("ALTER TABLE " & Catalog.Quote(m_table.Name) & " DROP COLUMN " & Catalog.Quote(c.Name))
            m_list.Remove(c)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_list.ToArray().GetEnumerator()
        End Function

        Private Function Find(ByVal name As String) As Column
            For Each c As Column In m_list
                If String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase) Then Return c
            Next
            Return Nothing
        End Function

    End Class

    Public Class Keys

        Private ReadOnly m_table As Table
        Friend ReadOnly List As New List(Of Key)

        Friend Sub New(ByVal table As Table)
            m_table = table
        End Sub

        ''' <summary>
        ''' A primary (adKeyPrimary 1) or unique (adKeyUnique 3) key on one column of a new table;
        ''' Catalog.Tables.Append makes it a constraint.
        ''' </summary>
        Public Sub Append(ByVal key As Object, Optional ByVal type As Integer = 1, Optional ByVal column As Object = Nothing)
            If m_table.Owner IsNot Nothing Then Throw New NotSupportedException("SQLite cannot add a key to an existing table.")
            If type <> 1 AndAlso type <> 3 Then Throw New NotSupportedException("Key type " & type & " is not supported.")
            If type = 1 AndAlso List.Exists(Function(k) k.Type = 1) Then Throw New ArgumentException("The table already has a primary key.")
            List.Add(New Key With {.Name = CStr(key), .Type = type, .Column = CStr(column)})
        End Sub

    End Class

    Friend Class Key
        Public Name As String
        Public Type As Integer
        Public Column As String
    End Class

End Namespace
