' Opens one shared ADO connection to the Access database under the application data folder and
' upgrades that database's schema in place. Callers must connect first, because every helper binds
' a new ADOX catalog to adoConn. The version functions infer a schema level from which columns or
' tables exist, and the matching update sub adds or recreates columns and the fax_on_demand table
' through ADOX. Two more subs rewrite stored fax_file paths to absolute paths under the data
' folder or back to relative ones, running each UPDATE in its own transaction. Connection, path
' and lookup failures are swallowed, while errors from creating columns and tables reach the
' caller.
Imports System.IO

' ReSharper disable InconsistentNaming

Module ModuleDataBase
	''' <summary>
	''' Late-bound ADODB.Connection shared by every routine here; it stays Nothing until
	''' DataBaseConnect runs and is released again by DataBaseDisConnect.
	''' </summary>
	Public adoConn As Object

	''' <summary>
	''' The ADO objects are created late-bound through CreateObject, so the type library's enum
	''' names aren't available; the key types and data types passed to ADOX are declared here as
	''' plain integers.
	''' </summary>
	Private Const adKeyUnique As Integer = 3
	Private Const adKeyPrimary As Integer = 1

	''' <summary>
	''' Passed both as Column.Type and as the second argument of Columns.Append; fnFieldAdd sets
	''' DefinedSize only for adVarWChar, so adLongVarWChar columns get no size.
	''' </summary>
	Private Const adInteger As Integer = 3
	Private Const adDate As Integer = 7
	Private Const adVarWChar As Integer = 202
	Private Const adLongVarWChar As Integer = 203

	''' <summary>
	''' Opens solmenex.mdb from the log subfolder of path_AppData, and Share Deny None lets other
	''' processes open the same file at the same time.
	''' </summary>
	Public Sub DataBaseConnect()
		Try
			adoConn = CreateObject("ADODB.Connection")
		Catch
		End Try
		Try
			' The Jet 4.0 provider is tried first.
			adoConn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Path.Combine(ModuleAppSettings.path_AppData, "log\solmenex.mdb") & ";Mode=Share Deny None;Persist Security Info=False;Jet OLEDB:Database Password=YOUR_DB_PASSWORD")
		Catch
			Try
				' If the Jet Open throws, the ACE 12.0 provider is tried with the same file and
				' options; if that also fails, the error is dropped and adoConn stays unopened, so
				' later calls fail inside their own handlers.
				adoConn.Open("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Path.Combine(ModuleAppSettings.path_AppData, "log\solmenex.mdb") & ";Mode=Share Deny None;Persist Security Info=False;Jet OLEDB:Database Password=YOUR_DB_PASSWORD")
			Catch
			End Try
		End Try
	End Sub

	''' <summary>
	''' Same two-provider sequence as DataBaseConnect, but the file is resolved under path_App
	''' instead of path_AppData.
	''' </summary>
	Public Sub DataBaseConnect_old()

		Try
			adoConn = CreateObject("ADODB.Connection")
		Catch
		End Try

		Try
			adoConn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Path.Combine(ModuleAppSettings.path_App, "log\solmenex.mdb") & ";Mode=Share Deny None;Persist Security Info=False;Jet OLEDB:Database Password=YOUR_DB_PASSWORD")
		Catch

			Try
				adoConn.Open("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Path.Combine(ModuleAppSettings.path_App, "log\solmenex.mdb") & ";Mode=Share Deny None;Persist Security Info=False;Jet OLEDB:Database Password=YOUR_DB_PASSWORD")
			Catch
			End Try
		End Try

	End Sub

	Public Sub DataBaseDisConnect()
		Try
			' Close throws if the connection was never opened; that is ignored so the reference is
			' still cleared.
			adoConn.Close()
		Catch
		End Try
		adoConn = Nothing
	End Sub

	''' <summary>
	''' Infers the level from the schema itself. If neither inbox nor mailout has mail_cc, the
	''' result is 5.2.1. If either one has it, the result depends on fax_on_demand: 5.4.1 without
	''' the table and 5.5.1 with it. For example, mail_cc in inbox alone plus no fax_on_demand gives
	''' 5.4.1.
	''' </summary>
	Public Function GetBDVersionOld() As String
		Dim bd_version As String
		If fnFieldsExists("inbox", "mail_cc") = False And fnFieldsExists("mailout", "mail_cc") = False Then
			bd_version = "5.2.1"
		Else
			If fnTableExists("fax_on_demand") = False Then
				bd_version = "5.4.1"
			Else
				bd_version = "5.5.1"
			End If
		End If
		Return bd_version
	End Function

	''' <summary>
	''' Expects a value from GetBDVersionOld; any other string, including 5.5.1, changes nothing.
	''' </summary>
	Public Sub UpdateBDOld(ByVal bd_version As String)
		If bd_version = "5.2.1" Then
			' Columns are dropped and re-added so they come back with the types and sizes below;
			' whatever data they held is discarded. fnFieldDelete ignores columns that don't
			' exist.
			fnFieldDelete("inbox", "route_to_mail")
			fnFieldDelete("inbox", "mail_format")
			fnFieldDelete("inbox", "save_to_folder")
			fnFieldDelete("inbox", "save_format")
			fnFieldDelete("inbox", "print_to")

			fnFieldAdd("inbox", "route_to_mail", adLongVarWChar)
			fnFieldAdd("inbox", "mail_cc", adLongVarWChar)
			fnFieldAdd("inbox", "mail_bcc", adLongVarWChar)
			fnFieldAdd("inbox", "mail_format", adVarWChar, 3)
			fnFieldAdd("inbox", "save_to_folder", adLongVarWChar)
			fnFieldAdd("inbox", "save_format", adVarWChar, 3)
			fnFieldAdd("inbox", "print_to", adLongVarWChar)

			fnFieldDelete("mailout", "mail_format")
			fnFieldDelete("mailout", "fax_priority")

			fnFieldAdd("mailout", "route_to_mail", adLongVarWChar)
			fnFieldAdd("mailout", "mail_cc", adLongVarWChar)
			fnFieldAdd("mailout", "mail_bcc", adLongVarWChar)
			fnFieldAdd("mailout", "mail_format", adVarWChar, 3)
			fnFieldAdd("mailout", "fax_priority", adVarWChar, 6)

			' A 5.2.1 database also lacks fax_on_demand, so it gets the same table that the 5.4.1
			' branch creates.
			fnTableFaxOnDemandAdd()

		ElseIf bd_version = "5.4.1" Then
			fnTableFaxOnDemandAdd()
		End If
	End Sub

	''' <summary>
	''' Uses the same inference as GetBDVersionOld, with outbox columns as markers. Without
	''' receipt_mailto the result is 7.1.1; with it but without wav_sec the result is 7.4.1;
	''' otherwise it is 7.5.1.
	''' </summary>
	Public Function GetBDVersion() As String
		Dim bd_version As String
		If fnFieldsExists("outbox", "receipt_mailto") = False Then
			bd_version = "7.1.1"
		Else
			If fnFieldsExists("outbox", "wav_sec") = False Then
				bd_version = "7.4.1"
			Else
				bd_version = "7.5.1"
			End If
		End If
		Return bd_version
	End Function

	''' <summary>
	''' fnFieldAdd skips columns that already exist, so a partly upgraded database or a second run
	''' adds only what is missing; 7.5.1 and unknown strings change nothing.
	''' </summary>
	Public Sub UpdateBD(ByVal bd_version As String)
		If bd_version = "7.1.1" Then
			fnFieldAdd("outbox", "receipt_mailto", adLongVarWChar)
			fnFieldAdd("outbox", "receipt_cc", adLongVarWChar)
			fnFieldAdd("outbox", "receipt_bcc", adLongVarWChar)
			fnFieldAdd("outbox", "receipt_format", adVarWChar, 3)
			fnFieldAdd("outbox", "wav_sec", adVarWChar, 10)
			fnFieldAdd("outbox", "wav_freq", adVarWChar, 11)

			fnFieldAdd("mailout", "wav_sec", adVarWChar, 10)
			fnFieldAdd("mailout", "wav_freq", adVarWChar, 11)

		ElseIf bd_version = "7.4.1" Then
			fnFieldAdd("outbox", "wav_sec", adVarWChar, 10)
			fnFieldAdd("outbox", "wav_freq", adVarWChar, 11)

			fnFieldAdd("mailout", "wav_sec", adVarWChar, 10)
			fnFieldAdd("mailout", "wav_freq", adVarWChar, 11)
		End If
	End Sub

	Public Sub CorrectBDFilePaths()
		' Each UPDATE commits on its own, so if a later one fails, the earlier tables keep their
		' new paths, the failed one is rolled back and the exception is swallowed. A rerun yields
		' the same paths unless the data folder itself contains a marker folder name, because
		' INSTR matches the first occurrence.
		Try
			adoConn.BeginTrans()
			' Example: with path_AppData D:\data, the value C:\old\faxout\a.tif has LEN 19 and
			' INSTR 8, so RIGHT keeps 19-8+1=12 characters, faxout\a.tif, and the stored value
			' becomes D:\data\faxout\a.tif. Doubling single quotes keeps a data path that contains
			' an apostrophe inside the SQL literal.
			adoConn.Execute("UPDATE outbox SET fax_file='" & Replace(ModuleAppSettings.path_AppData, "'", "''") & "\' + RIGHT(fax_file, LEN(fax_file)-INSTR(fax_file, 'faxout\')+1) WHERE fax_file  LIKE '%faxout\%'")
			adoConn.CommitTrans()

			adoConn.BeginTrans()
			' Audio files share the outbox fax_file column, so their marker folder is rewritten
			' the same way.
			adoConn.Execute("UPDATE outbox SET fax_file='" & Replace(ModuleAppSettings.path_AppData, "'", "''") & "\' + RIGHT(fax_file, LEN(fax_file)-INSTR(fax_file, 'audioout\')+1) WHERE fax_file  LIKE '%audioout\%'")
			adoConn.CommitTrans()

			adoConn.BeginTrans()
			' The inbox rows use the fax\ folder as their marker.
			adoConn.Execute("UPDATE inbox SET fax_file='" & Replace(ModuleAppSettings.path_AppData, "'", "''") & "\' + RIGHT(fax_file, LEN(fax_file)-INSTR(fax_file, 'fax\')+1) WHERE fax_file  LIKE '%fax\%'")
			adoConn.CommitTrans()
		Catch
			' The failed UPDATE's transaction is rolled back, so it does not stay open on the
			' shared connection.
			Try
				adoConn.RollbackTrans()
			Catch
			End Try
		End Try
	End Sub

	''' <summary>
	''' Turns absolute fax_file paths back into paths that start at the marker folder, for outbox
	''' faxout\ and inbox fax\ rows only; audioout rows are left as they are.
	''' </summary>
	Public Sub DownGradeBDFilePaths()
		Try
			adoConn.BeginTrans()
			' Example: D:\data\faxout\a.tif becomes faxout\a.tif. A value that is already relative
			' has INSTR 1, so RIGHT keeps the whole string and a rerun leaves it unchanged.
			adoConn.Execute("UPDATE outbox SET fax_file=RIGHT(fax_file, LEN(fax_file)-INSTR(fax_file, 'faxout\')+1) WHERE fax_file  LIKE '%faxout\%'")
			adoConn.CommitTrans()

			adoConn.BeginTrans()
			adoConn.Execute("UPDATE inbox SET fax_file=RIGHT(fax_file, LEN(fax_file)-INSTR(fax_file, 'fax\')+1) WHERE fax_file  LIKE '%fax\%'")
			adoConn.CommitTrans()
		Catch
			' The failed UPDATE's transaction is rolled back, so it does not stay open on the
			' shared connection.
			Try
				adoConn.RollbackTrans()
			Catch
			End Try
		End Try
	End Sub

	#Region "functions"

	''' <summary>
	''' Looks through the catalog's tables and linked tables for the named table, then through its
	''' columns for the field. The names are compared with VB's =, so any mismatch in case counts as
	''' absent.
	''' </summary>
	Private Function fnFieldsExists(ByVal strTableName As String, ByVal strFieldsName As String) As Boolean
		Dim adoCat As Object
		Dim adoTab As Object
		Dim adoCol As Object
		Dim bReturn As Boolean
		On Error GoTo ErrHnd
		adoCat = CreateObject("ADOX.Catalog")
		adoCat.ActiveConnection = adoConn
		bReturn = False
		For Each adoTab In adoCat.Tables
			' The type filter skips views and system tables, so a column of a view is never
			' reported.
			If (adoTab.Type = "TABLE") Or (adoTab.Type = "LINK") Then
				If adoTab.Name = strTableName Then
					For Each adoCol In adoTab.Columns
						If adoCol.Name = strFieldsName Then
							bReturn = True
							Exit For
						End If
					Next
				End If
			End If
		Next
		adoCat = Nothing
		adoTab = Nothing
		adoCol = Nothing
		fnFieldsExists = bReturn
		On Error GoTo 0
ExitHnd:
		Exit Function
' On any ADOX error the function returns before its result is assigned, so callers get False and
' treat the field as missing.
ErrHnd:
		Resume ExitHnd
	End Function

	''' <summary>
	''' Reports whether the catalog has a table or linked table with this exact name. On error it
	''' returns whatever was set before the failure, which is False unless the match was already
	''' found.
	''' </summary>
	Private Function fnTableExists(ByVal strTableName As String) As Boolean
		Dim adoCat As Object
		Dim adoTab As Object
		On Error GoTo ErrHnd
		adoCat = CreateObject("ADOX.Catalog")
		adoCat.ActiveConnection = adoConn
		fnTableExists = False
		For Each adoTab In adoCat.Tables
			If (adoTab.Type = "TABLE") Or (adoTab.Type = "LINK") Then
				If adoTab.Name = strTableName Then
					fnTableExists = True
					Exit For
				End If
			End If
		Next
		adoCat = Nothing
		adoTab = Nothing
		On Error GoTo 0
ExitHnd:
		Exit Function
ErrHnd:
		Resume ExitHnd
	End Function

	''' <summary>
	''' Adds the column only when the named table exists and does not already have it, which keeps
	''' repeated upgrades harmless. It has no error trap, so a failure here raises to the caller of
	''' UpdateBD or UpdateBDOld.
	''' </summary>
	Private Sub fnFieldAdd(ByVal strTableName As String, ByVal strFieldName As String, ByVal lngFieldType As Integer, Optional ByVal lngFieldSize As Integer = 255, Optional ByVal bFieldNullable As Boolean = True, Optional ByVal bFieldZeroLength As Boolean = True, Optional ByVal bFieldUNICODEStrings As Boolean = False)
		Dim adoCat As Object
		Dim adoTab As Object
		Dim adoCol As Object
		Dim bExists As Boolean
		bExists = False
		adoCat = CreateObject("ADOX.Catalog")
		adoCat.ActiveConnection = adoConn
		For Each adoTab In adoCat.Tables
			If (adoTab.Type = "TABLE") Or (adoTab.Type = "LINK") Then
				If adoTab.Name = strTableName Then
					For Each adoCol In adoTab.Columns
						If adoCol.Name = strFieldName Then
							bExists = True
							Exit For
						End If
					Next
					If bExists = False Then
						' Setting ParentCatalog before the Properties lines is needed because ADOX
						' exposes the provider-specific column properties only once the column is
						' tied to a catalog.
						adoCol = CreateObject("ADOX.Column")
						With adoCol
							.ParentCatalog = adoCat
							.Name = strFieldName
							.Type = lngFieldType
							' lngFieldSize defaults to 255 and is applied only to adVarWChar, so
							' the sizes passed elsewhere, such as 3 or 10, set the text length.
							If lngFieldType = adVarWChar Then
								.DefinedSize = lngFieldSize
							End If
							.Properties("Nullable") = bFieldNullable
							.Properties("Jet OLEDB:Allow Zero Length").Value = bFieldZeroLength
							.Properties("Jet OLEDB:Compressed UNICODE Strings").Value = bFieldUNICODEStrings
						End With
						' Appending to a table already in the catalog alters the database schema
						' at once.
						adoTab.Columns.Append(adoCol, lngFieldType)
					End If
				End If
			End If
		Next

		adoCat = Nothing
		adoTab = Nothing
		adoCol = Nothing
	End Sub

	''' <summary>
	''' Drops a column when it exists. If the table or the column is missing, the error jumps
	''' straight to cleanup, so nothing happens and nothing is reported.
	''' </summary>
	Private Sub fnFieldDelete(ByVal strTableName As String, ByVal strFieldName As String)
		Dim adoCat As Object
		Dim adoTab As Object
		On Error GoTo ErrHnd
		adoCat = CreateObject("ADOX.Catalog")
		adoCat.ActiveConnection = adoConn
		adoTab = adoCat.Tables.Item(strTableName)
		adoTab.Columns.Delete(strFieldName)
' The label is also reached on success by falling through, so the same cleanup runs in both cases.
ErrHnd:
		adoCat = Nothing
		adoTab = Nothing
	End Sub

	''' <summary>
	''' Builds the whole table in memory and creates it with a single Tables.Append at the end. It
	''' has no error trap, so a failure there, such as the table already existing, raises to the
	''' caller.
	''' </summary>
	Private Sub fnTableFaxOnDemandAdd()
		Dim adoCat As Object
		Dim adoTab As Object
		Dim adoCol As Object

		adoCat = CreateObject("ADOX.Catalog")
		adoCat.ActiveConnection = adoConn
		' A new ADOX.Table exists only in memory until it is appended to the catalog.
		adoTab = CreateObject("ADOX.Table")

		With adoTab
			.Name = "fax_on_demand"
		End With

		'AutoIncrement
		adoCol = CreateObject("ADOX.Column")

		With adoCol
			.ParentCatalog = adoCat
			.Name = "ID"
			.Type = adInteger
			' AutoIncrement makes ID an autonumber column, which gives the primary key below its
			' values.
			.Properties("AutoIncrement").Value = True
		End With
		adoTab.Columns.Append(adoCol, adInteger)

		'Primary Key
		adoTab.Keys.Append("ID", adKeyUnique, "ID")
		' A unique index and a primary key are both defined on ID, each under its own name.
		adoTab.Keys.Append("PrimaryKey", adKeyPrimary, "ID")

		'DateTime
		adoCol = CreateObject("ADOX.Column")

		With adoCol
			.ParentCatalog = adoCat
			.Name = "start_datetime"
			.Type = adDate
			.Properties("Nullable") = True
		End With

		adoTab.Columns.Append(adoCol, adDate)

		'DateTime
		adoCol = CreateObject("ADOX.Column")

		With adoCol
			.ParentCatalog = adoCat
			.Name = "end_datetime"
			.Type = adDate
			.Properties("Nullable") = True
		End With

		adoTab.Columns.Append(adoCol, adDate)

		'fax_file
		adoCol = CreateObject("ADOX.Column")

		With adoCol
			.ParentCatalog = adoCat
			.Name = "fax_file"
			.Type = adVarWChar
			.DefinedSize = 255
			.Properties("Nullable") = True
			.Properties("Jet OLEDB:Allow Zero Length").Value = True
			.Properties("Jet OLEDB:Compressed UNICODE Strings").Value = False
		End With

		adoTab.Columns.Append(adoCol, adVarWChar)

		'far_ident
		adoCol = CreateObject("ADOX.Column")

		With adoCol
			.ParentCatalog = adoCat
			.Name = "far_ident"
			.Type = adVarWChar
			.DefinedSize = 20
			.Properties("Nullable") = True
			.Properties("Jet OLEDB:Allow Zero Length").Value = True
			.Properties("Jet OLEDB:Compressed UNICODE Strings").Value = False
		End With

		adoTab.Columns.Append(adoCol, adVarWChar)

		'local_ident
		adoCol = CreateObject("ADOX.Column")

		With adoCol
			.ParentCatalog = adoCat
			.Name = "local_ident"
			.Type = adVarWChar
			.DefinedSize = 20
			.Properties("Nullable") = True
			.Properties("Jet OLEDB:Allow Zero Length").Value = True
			.Properties("Jet OLEDB:Compressed UNICODE Strings").Value = False
		End With

		adoTab.Columns.Append(adoCol, adVarWChar)

		'header_info
		adoCol = CreateObject("ADOX.Column")

		With adoCol
			.ParentCatalog = adoCat
			.Name = "header_info"
			.Type = adVarWChar
			.DefinedSize = 50
			.Properties("Nullable") = True
			.Properties("Jet OLEDB:Allow Zero Length").Value = True
			.Properties("Jet OLEDB:Compressed UNICODE Strings").Value = False
		End With

		adoTab.Columns.Append(adoCol, adVarWChar)

		'bit_rate
		adoCol = CreateObject("ADOX.Column")

		With adoCol
			.ParentCatalog = adoCat
			.Name = "bit_rate"
			.Type = adVarWChar
			.DefinedSize = 5
			.Properties("Nullable") = True
			.Properties("Jet OLEDB:Allow Zero Length").Value = True
			.Properties("Jet OLEDB:Compressed UNICODE Strings").Value = False
		End With

		adoTab.Columns.Append(adoCol, adVarWChar)

		'error_correcting_mode
		adoCol = CreateObject("ADOX.Column")

		With adoCol
			.ParentCatalog = adoCat
			.Name = "error_correcting_mode"
			.Type = adVarWChar
			.DefinedSize = 1
			.Properties("Nullable") = True
			.Properties("Jet OLEDB:Allow Zero Length").Value = True
			.Properties("Jet OLEDB:Compressed UNICODE Strings").Value = False
		End With

		adoTab.Columns.Append(adoCol, adVarWChar)

		'pages_transferred
		adoCol = CreateObject("ADOX.Column")

		With adoCol
			.ParentCatalog = adoCat
			.Name = "pages_transferred"
			.Type = adVarWChar
			.DefinedSize = 5
			.Properties("Nullable") = True
			.Properties("Jet OLEDB:Allow Zero Length").Value = True
			.Properties("Jet OLEDB:Compressed UNICODE Strings").Value = False
		End With

		adoTab.Columns.Append(adoCol, adVarWChar)

		'pages_in_file
		adoCol = CreateObject("ADOX.Column")

		With adoCol
			.ParentCatalog = adoCat
			.Name = "pages_in_file"
			.Type = adVarWChar
			.DefinedSize = 5
			.Properties("Nullable") = True
			.Properties("Jet OLEDB:Allow Zero Length").Value = True
			.Properties("Jet OLEDB:Compressed UNICODE Strings").Value = False
		End With

		adoTab.Columns.Append(adoCol, adVarWChar)

		'x_resolution
		adoCol = CreateObject("ADOX.Column")

		With adoCol
			.ParentCatalog = adoCat
			.Name = "x_resolution"
			.Type = adVarWChar
			.DefinedSize = 5
			.Properties("Nullable") = True
			.Properties("Jet OLEDB:Allow Zero Length").Value = True
			.Properties("Jet OLEDB:Compressed UNICODE Strings").Value = False
		End With

		adoTab.Columns.Append(adoCol, adVarWChar)

		'y_resolution
		adoCol = CreateObject("ADOX.Column")

		With adoCol
			.ParentCatalog = adoCat
			.Name = "y_resolution"
			.Type = adVarWChar
			.DefinedSize = 5
			.Properties("Nullable") = True
			.Properties("Jet OLEDB:Allow Zero Length").Value = True
			.Properties("Jet OLEDB:Compressed UNICODE Strings").Value = False
		End With

		adoTab.Columns.Append(adoCol, adVarWChar)

		'rezalt
		adoCol = CreateObject("ADOX.Column")

		With adoCol
			.ParentCatalog = adoCat
			.Name = "rezalt"
			.Type = adVarWChar
			.DefinedSize = 255
			.Properties("Nullable") = True
			.Properties("Jet OLEDB:Allow Zero Length").Value = True
			.Properties("Jet OLEDB:Compressed UNICODE Strings").Value = False
		End With

		adoTab.Columns.Append(adoCol, adVarWChar)

		'call_party_a
		adoCol = CreateObject("ADOX.Column")

		With adoCol
			.ParentCatalog = adoCat
			.Name = "call_party_a"
			.Type = adVarWChar
			.DefinedSize = 255
			.Properties("Nullable") = True
			.Properties("Jet OLEDB:Allow Zero Length").Value = True
			.Properties("Jet OLEDB:Compressed UNICODE Strings").Value = False
		End With

		adoTab.Columns.Append(adoCol, adVarWChar)

		'call_party_b
		adoCol = CreateObject("ADOX.Column")

		With adoCol
			.ParentCatalog = adoCat
			.Name = "call_party_b"
			.Type = adVarWChar
			.DefinedSize = 255
			.Properties("Nullable") = True
			.Properties("Jet OLEDB:Allow Zero Length").Value = True
			.Properties("Jet OLEDB:Compressed UNICODE Strings").Value = False
		End With

		adoTab.Columns.Append(adoCol, adVarWChar)

		'fax_protocol
		adoCol = CreateObject("ADOX.Column")

		With adoCol
			.ParentCatalog = adoCat
			.Name = "fax_protocol"
			.Type = adVarWChar
			.DefinedSize = 5
			.Properties("Nullable") = True
			.Properties("Jet OLEDB:Allow Zero Length").Value = True
			.Properties("Jet OLEDB:Compressed UNICODE Strings").Value = False
		End With

		adoTab.Columns.Append(adoCol, adVarWChar)

		'Call_ID
		adoCol = CreateObject("ADOX.Column")

		With adoCol
			.ParentCatalog = adoCat
			.Name = "Call_ID"
			.Type = adVarWChar
			.DefinedSize = 20
			.Properties("Nullable") = True
			.Properties("Jet OLEDB:Allow Zero Length").Value = True
			.Properties("Jet OLEDB:Compressed UNICODE Strings").Value = False
		End With

		adoTab.Columns.Append(adoCol, adVarWChar)

		' This is the step that actually creates fax_on_demand with all of its columns and keys.
		adoCat.Tables.Append(adoTab)

		adoCat = Nothing
		adoTab = Nothing
		adoCol = Nothing
	End Sub

	#End Region

End Module
