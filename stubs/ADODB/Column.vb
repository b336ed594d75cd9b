' Stand-in for ADOX's Column (ADOX.Column) with its Properties collection over SQLite: the ADO
' type, size and the Jet column properties become the SQLite column definition.

Namespace ADOX

    <System.Runtime.InteropServices.ProgId("ADOX.Column")>
    Public Class Column

        Private ReadOnly m_properties As New Properties(Me)

        Public Property ParentCatalog As Object
        Public Property Name As String = ""

        ''' <summary>
        ''' An ADO DataTypeEnum value; adVarWChar (202) unless set, as in ADOX.
        ''' </summary>
        Public Property Type As Integer = 202
        Public Property DefinedSize As Integer

        ''' <summary>
        ''' The provider properties; they can be reached only once ParentCatalog is set.
        ''' </summary>
        Public ReadOnly Property Properties As Properties
            Get
                Return m_properties
            End Get
        End Property

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A column SQLite reports for a table in the catalog.
        ''' </summary>
        Friend Sub New(ByVal cat As Catalog, ByVal name As String, ByVal declaredType As String, ByVal notNull As Boolean, ByVal primaryKey As Boolean)
            ParentCatalog = cat
            Me.Name = name
            Dim t As String = declaredType.ToUpperInvariant()
            If t.StartsWith("INT") Then
                Type = 3
            ElseIf t.StartsWith("DATE") Then
                Type = 7
            ElseIf t.StartsWith("BOOL") OrElse t = "BIT" Then
                Type = 11
            ElseIf t.StartsWith("VARCHAR") OrElse t.StartsWith("NVARCHAR") Then
                Type = 202
                Dim open As Integer = t.IndexOf("("c)
                If open > 0 Then DefinedSize = CInt(Val(t.Substring(open + 1)))
            Else
                Type = 203
            End If
            m_properties.Find("Nullable").Value = Not notNull
            ' An INTEGER PRIMARY KEY column is SQLite's rowid, numbered by SQLite.
            m_properties.Find("AutoIncrement").Value = (Type = 3 AndAlso primaryKey)
            m_properties.Find("Jet OLEDB:Allow Zero Length").Value = True
        End Sub

        Friend ReadOnly Property AutoIncrement As Boolean
            Get
                Return CBool(m_properties.Find("AutoIncrement").Value)
            End Get
        End Property

        ''' <summary>
        ''' The SQLite column definition: type, NOT NULL unless Nullable, and for text a check that
        ''' keeps out "" unless Jet OLEDB:Allow Zero Length is set.
        ''' </summary>
        Friend Function Definition() As String
            Dim q As String = Catalog.Quote(Name)
            Dim sql As String = q & " "
            Select Case Type
                Case 3 : sql &= "INTEGER"
                Case 7 : sql &= "DATETIME"
                Case 11 : sql &= "BOOLEAN"
                Case 202 : sql &= "VARCHAR(" & If(DefinedSize > 0, DefinedSize, 255) & ")"
                Case 203 : sql &= "TEXT"
                Case Else : Throw New NotSupportedException("Column type " & Type & " is not supported.")
            End Select
            If Not CBool(m_properties.Find("Nullable").Value) Then sql &= " NOT NULL"
            If (Type = 202 OrElse Type = 203) AndAlso Not CBool(m_properties.Find("Jet OLEDB:Allow Zero Length").Value) Then sql &= " CHECK (" & q & " <> '')"
            Return sql
        End Function

    End Class

    Public Class Properties

        Private ReadOnly m_column As Column
        Private ReadOnly m_list As New List(Of [Property])

        Friend Sub New(ByVal column As Column)
            m_column = column
            ' ADOX's defaults for a new column.
            For Each name As String In {"Nullable", "AutoIncrement", "Jet OLEDB:Allow Zero Length", "Jet OLEDB:Compressed UNICODE Strings"}
                m_list.Add(New [Property](name, False))
            Next
        End Sub

        ''' <summary>
        ''' The property of that name; setting it sets its Value. Raises for an unknown name, or
        ''' while the column has no ParentCatalog, as ADOX does.
        ''' </summary>
        Default Public Property Item(ByVal name As String) As Object
            Get
                If m_column.ParentCatalog Is Nothing Then Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal (the column has no ParentCatalog): " & name)
                Dim p As [Property] = Find(name)
                If p Is Nothing Then Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & name)
                Return p
            End Get
            Set(ByVal value As Object)
                CType(Item(name), [Property]).Value = value
            End Set
        End Property

        Friend Function Find(ByVal name As String) As [Property]
            Return m_list.Find(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

    End Class

    Public Class [Property]

        Public ReadOnly Property Name As String
        Public Property Value As Object

        Friend Sub New(ByVal name As String, ByVal value As Object)
            Me.Name = name
            Me.Value = value
        End Sub

    End Class

End Namespace
