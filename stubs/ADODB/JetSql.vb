' Stand-in for the Jet SQL dialect that ADO's Connection.Execute hands to Jet: the few places where
' SQLite reads it differently are translated here, and Jet's RIGHT, LEN, INSTR and its LIKE are
' registered with SQLite (Mono.Data.Sqlite's SqliteFunction).

Namespace ADODB

    Friend Module JetSql

        Private m_registered As Boolean

        ''' <summary>
        ''' Jet functions whose result is text, so a '+' beside a call to one joins text.
        ''' </summary>
        Private ReadOnly TextFunctions As String() = {"RIGHT"}

        Friend Sub RegisterFunctions()
            SyncLock TextFunctions
                If m_registered Then Return
                SqliteFunction.RegisterFunction(GetType(JetRight))
                SqliteFunction.RegisterFunction(GetType(JetLen))
                SqliteFunction.RegisterFunction(GetType(JetInStr))
                SqliteFunction.RegisterFunction(GetType(JetLike))
                m_registered = True
            End SyncLock
        End Sub

        ''' <summary>
        ''' Jet joins text with '+'; SQLite adds numbers with it and joins with '||'. A '+' is taken
        ''' to join text when a text literal or a call to a text function stands beside it, and is
        ''' then written '||'. RIGHT( becomes JET_RIGHT(. Text literals pass through untouched.
        ''' </summary>
        Friend Function Translate(ByVal sql As String) As String
            Dim tokens As New List(Of String)
            Dim i As Integer = 0
            While i < sql.Length
                Dim c As Char = sql(i)
                Dim j As Integer = i + 1
                If c = "'"c Then
                    ' A quote inside a literal is doubled.
                    While j < sql.Length
                        If sql(j) = "'"c Then
                            If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then
                                j += 1
                            Else
                                Exit While
                            End If
                        End If
                        j += 1
                    End While
                    If j >= sql.Length Then Throw New ArgumentException("Unterminated text literal in: " & sql)
                    j += 1
                ElseIf c = "["c Then
                    j = sql.IndexOf("]"c, i) + 1
                    If j = 0 Then Throw New ArgumentException("Unterminated [name] in: " & sql)
                ElseIf Char.IsLetterOrDigit(c) OrElse c = "_"c Then
                    While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c)
                        j += 1
                    End While
                ElseIf Char.IsWhiteSpace(c) Then
                    While j < sql.Length AndAlso Char.IsWhiteSpace(sql(j))
                        j += 1
                    End While
                End If
                tokens.Add(sql.Substring(i, j - i))
                i = j
            End While

            ' Marks each ')' that closes a call to a text function.
            Dim textCallEnd As New HashSet(Of Integer)
            Dim opened As New Stack(Of Boolean)
            For k As Integer = 0 To tokens.Count - 1
                If tokens(k) = "(" Then
                    Dim p As Integer = Neighbour(tokens, k, -1)
                    opened.Push(p >= 0 AndAlso IsTextFunction(tokens(p)))
                ElseIf tokens(k) = ")" AndAlso opened.Count > 0 Then
                    If opened.Pop() Then textCallEnd.Add(k)
                End If
            Next

            Dim sb As New System.Text.StringBuilder()
            For k As Integer = 0 To tokens.Count - 1
                Dim t As String = tokens(k)
                Dim following As Integer = Neighbour(tokens, k, 1)
                If t.ToUpperInvariant() = "RIGHT" AndAlso following >= 0 AndAlso tokens(following) = "(" Then
                    ' RIGHT is a keyword to SQLite (RIGHT JOIN), so Jet's RIGHT() is called JET_RIGHT.
                    t = "JET_RIGHT"
                ElseIf t = "+" Then
                    Dim preceding As Integer = Neighbour(tokens, k, -1)
                    If (preceding >= 0 AndAlso (tokens(preceding).StartsWith("'") OrElse textCallEnd.Contains(preceding))) OrElse
                       (following >= 0 AndAlso (tokens(following).StartsWith("'") OrElse (IsTextFunction(tokens(following)) AndAlso Neighbour(tokens, following, 1) >= 0 AndAlso tokens(Neighbour(tokens, following, 1)) = "("))) Then
                        t = "||"
                    End If
                End If
                sb.Append(t)
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' The index of the nearest token before (step -1) or after (step 1) k that is not blank, or -1.
        ''' </summary>
        Private Function Neighbour(ByVal tokens As List(Of String), ByVal k As Integer, ByVal stepBy As Integer) As Integer
            Dim m As Integer = k + stepBy
            While m >= 0 AndAlso m < tokens.Count
                If tokens(m).Trim() <> "" Then Return m
                m += stepBy
            End While
            Return -1
        End Function

        Private Function IsTextFunction(ByVal token As String) As Boolean
            Return Array.IndexOf(TextFunctions, token.ToUpperInvariant()) >= 0
        End Function

        Private Function IsNull(ByVal args As Object()) As Boolean
            For Each a As Object In args
                If a Is Nothing OrElse TypeOf a Is DBNull Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Jet's RIGHT(text, n) (as JET_RIGHT): the last n characters, all of them when n is longer. A Null argument
        ''' or a negative n (an error in Jet) gives Null.
        ''' </summary>
        <SqliteFunction(Name:="JET_RIGHT", Arguments:=2, FuncType:=FunctionType.Scalar)>
        Friend Class JetRight
            Inherits SqliteFunction
            Public Overrides Function Invoke(ByVal args() As Object) As Object
                If IsNull(args) Then Return Nothing
                Dim s As String = CStr(args(0))
                Dim n As Long = CLng(args(1))
                If n < 0 Then Return Nothing
                If n >= s.Length Then Return s
                Return s.Substring(s.Length - CInt(n))
            End Function
        End Class

        ''' <summary>
        ''' Jet's LEN(text): the number of characters.
        ''' </summary>
        <SqliteFunction(Name:="LEN", Arguments:=1, FuncType:=FunctionType.Scalar)>
        Friend Class JetLen
            Inherits SqliteFunction
            Public Overrides Function Invoke(ByVal args() As Object) As Object
                If IsNull(args) Then Return Nothing
                Return CLng(CStr(args(0)).Length)
            End Function
        End Class

        ''' <summary>
        ''' Jet's INSTR(text, part): the 1-based place of the first match, 0 when absent, comparing
        ''' without regard to case, as Jet's text compare does (and as its LIKE matches).
        ''' </summary>
        <SqliteFunction(Name:="INSTR", Arguments:=2, FuncType:=FunctionType.Scalar)>
        Friend Class JetInStr
            Inherits SqliteFunction
            Public Overrides Function Invoke(ByVal args() As Object) As Object
                If IsNull(args) Then Return Nothing
                Return CLng(CStr(args(0)).IndexOf(CStr(args(1)), StringComparison.OrdinalIgnoreCase) + 1)
            End Function
        End Class

        ''' <summary>
        ''' Jet's LIKE as ADO gives it (ANSI-92 wildcards): '%' any run, '_' one character, [list] and
        ''' [!list] or [^list] one character in or not in the list; every other character, '\'
        ''' included, stands for itself. Letters match without regard to case. SQLite calls
        ''' like(pattern, value) for "value LIKE pattern".
        ''' </summary>
        <SqliteFunction(Name:="LIKE", Arguments:=2, FuncType:=FunctionType.Scalar)>
        Friend Class JetLike
            Inherits SqliteFunction
            Public Overrides Function Invoke(ByVal args() As Object) As Object
                If IsNull(args) Then Return Nothing
                Dim pattern As String = CStr(args(0))
                Dim rx As New System.Text.StringBuilder("^")
                Dim i As Integer = 0
                While i < pattern.Length
                    Dim c As Char = pattern(i)
                    Dim close As Integer = If(c = "["c AndAlso i + 1 < pattern.Length, pattern.IndexOf("]"c, i + 1), -1)
                    If c = "%"c Then
                        rx.Append(".*")
                    ElseIf c = "_"c Then
                        rx.Append(".")
                    ElseIf close > i + 1 Then
                        Dim list As String = pattern.Substring(i + 1, close - i - 1)
                        rx.Append("[")
                        If list.StartsWith("!") OrElse list.StartsWith("^") Then
                            rx.Append("^")
                            list = list.Substring(1)
                        End If
                        rx.Append(list.Replace("\", "\\").Replace("[", "\[").Replace("^", "\^")).Append("]")
                        i = close
                    Else
                        rx.Append(System.Text.RegularExpressions.Regex.Escape(c))
                    End If
                    i += 1
                End While
                rx.Append("$")
                Dim opts As System.Text.RegularExpressions.RegexOptions = System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline Or System.Text.RegularExpressions.RegexOptions.CultureInvariant
                Return If(System.Text.RegularExpressions.Regex.IsMatch(CStr(args(1)), rx.ToString(), opts), 1L, 0L)
            End Function
        End Class

    End Module

End Namespace
