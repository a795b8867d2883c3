' Part of the SQL Server stand-in: one SQLite database file per catalog (database name), and the
' running of T-SQL statements and stored procedures on it.
Imports System.Globalization
Imports System.IO
Imports Microsoft.Data.Sqlite

''' <summary>
''' The SQL Server type a result column is described with.
''' </summary>
Public Enum SqlKind
    Int1
    Int2
    Int4
    Int8
    Bit
    [Decimal]
    Money
    Float
    DateTime
    Guid
    NVarChar
End Enum

Public Class ResultColumn
    Public Name As String
    Public Kind As SqlKind
    Public Scale As Integer
End Class

''' <summary>
''' What one statement gave: a rowset (Columns set) and/or a count of rows.
''' </summary>
Public Class StatementResult
    Public Columns As List(Of ResultColumn)
    Public Rows As New List(Of Object())
    Public RowCount As Long
    Public HasCount As Boolean
    Public Command As Integer
End Class

Public Class StoredProcedure
    Public Name As String
    Public Parameters As New List(Of ProcedureParameter)
    Public Body As String
End Class

Public Class ProcedureParameter
    Public Name As String
    Public TypeName As String
    Public Size As Integer
    Public Precision As Integer
    Public Scale As Integer
    Public IsOutput As Boolean
    Public HasDefault As Boolean
End Class

Public Class Catalog
    Implements IDisposable

    Public ReadOnly Name As String
    Public ReadOnly Connection As SqliteConnection
    Private ReadOnly m_dicColumnTypes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private m_blnFormatOnly As Boolean

    Public Sub New(strDataFolder As String, strName As String)
        Name = strName
        Directory.CreateDirectory(strDataFolder)
        Connection = New SqliteConnection("Data Source=" & Path.Combine(strDataFolder, strName & ".db") & ";Pooling=False;Default Timeout=30")
        Connection.Open()
        Connection.CreateFunction(Of Object, Object)("tds_datetime", Function(objValue) NormalizeDate(objValue), True)
        Connection.CreateFunction("tds_now", Function() Date.Now.ToString(DateFormat, CultureInfo.InvariantCulture), False)
        Connection.CreateFunction("tds_trancount", Function() If(InTransaction(), 1, 0), False)
        Run("PRAGMA journal_mode=WAL")
        Run("CREATE TABLE IF NOT EXISTS __procedures (name TEXT PRIMARY KEY COLLATE NOCASE, parameters TEXT, body TEXT)")
    End Sub

    Private Sub Run(strSql As String)
        Using cmd = Connection.CreateCommand()
            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Connection.Dispose()
    End Sub

    ''' <summary>
    ''' Runs a T-SQL batch, adding each statement's result to lstResults as it goes, so that the
    ''' results before a failing statement are kept.
    ''' </summary>
    Public Sub Execute(strSql As String, dicParams As Dictionary(Of String, Object), lstResults As List(Of StatementResult))
        ' Every SET other than FMTONLY is ignored, including SET @variable assignments and SET
        ' NOCOUNT ON, so counts still come back here, where SQL Server would assign the variable
        ' or stop the counts.
        For Each lstStatement In SplitStatements(Tokenize(strSql))
            Dim lstWords = lstStatement.Where(Function(t) t.Kind <> TokenKind.Space).ToList()
            If lstWords(0).IsWord("CREATE") AndAlso lstWords(1).IsWord("TABLE") Then
                CreateTable(lstStatement)
                lstResults.Add(New StatementResult())
            ElseIf lstWords(0).IsWord("CREATE") AndAlso (lstWords(1).IsWord("PROCEDURE") OrElse lstWords(1).IsWord("PROC")) Then
                CreateProcedure(lstStatement)
                lstResults.Add(New StatementResult())
            ElseIf lstWords(0).IsWord("EXEC") OrElse lstWords(0).IsWord("EXECUTE") Then
                ExecuteStatement(lstWords, dicParams, lstResults)
            ElseIf lstWords(0).IsWord("SET") Then
                ' SET FMTONLY ON: the selects that follow give their columns without rows.
                If lstWords(1).IsWord("FMTONLY") Then m_blnFormatOnly = lstWords(2).IsWord("ON")
            Else
                Dim srResult As StatementResult = RunStatement(Translate(lstStatement), dicParams, CommandOf(lstWords(0)))
                ' Only the rows are dropped: the statement still runs, so its writes still happen,
                ' whereas SQL Server under FMTONLY ON returns the metadata without processing any
                ' rows or changing data.
                If m_blnFormatOnly Then srResult.Rows.Clear()
                lstResults.Add(srResult)
            End If
        Next
    End Sub

    Private Shared Function CommandOf(tkFirst As SqlToken) As Integer
        Select Case tkFirst.Value.ToUpperInvariant()
            Case "SELECT" : Return &HC1
            Case "INSERT" : Return &HC3
            Case "DELETE" : Return &HC4
            Case "UPDATE" : Return &HC5
            Case Else : Return 0
        End Select
    End Function

    Private Function RunStatement(strSql As String, dicParams As Dictionary(Of String, Object), intCommand As Integer) As StatementResult
        Dim srResult As New StatementResult With {.Command = intCommand}
        Using cmd = Connection.CreateCommand()
            cmd.CommandText = strSql
            For Each tk In Tokenize(strSql).Where(Function(t) t.Kind = TokenKind.Variable)
                If cmd.Parameters.Contains(tk.Value) Then Continue For
                Dim objValue As Object = Nothing
                If dicParams Is Nothing OrElse Not dicParams.TryGetValue(tk.Value, objValue) Then
                    Throw New InvalidOperationException("Must declare the scalar variable """ & tk.Value & """.")
                End If
                cmd.Parameters.AddWithValue(tk.Value, If(objValue, DBNull.Value))
            Next
            Using rdr = cmd.ExecuteReader()
                If rdr.FieldCount > 0 Then
                    Dim intCount As Integer = rdr.FieldCount
                    While rdr.Read()
                        Dim aobjRow(intCount - 1) As Object
                        rdr.GetValues(aobjRow)
                        srResult.Rows.Add(aobjRow)
                    End While
                    srResult.Columns = DescribeColumns(rdr, srResult.Rows, TargetTable(strSql))
                    srResult.RowCount = srResult.Rows.Count
                    srResult.HasCount = True
                    ' SELECT's count is not a count of rows changed.
                    If intCommand = 0 Then srResult.Command = &HC1
                Else
                    srResult.RowCount = Math.Max(rdr.RecordsAffected, 0)
                    srResult.HasCount = intCommand <> 0
                End If
            End Using
        End Using
        Return srResult
    End Function

    ''' <summary>
    ''' A column of a table keeps the type it was declared with; a computed column (COUNT, MAX,
    ''' SUM, SCOPE_IDENTITY ...) is typed from its values.
    ''' </summary>
    ''' <summary>
    ''' The table an INSERT, UPDATE or DELETE writes, whose columns its RETURNING gives back.
    ''' </summary>
    Private Shared Function TargetTable(strSql As String) As String
        Dim lstWords = Tokenize(strSql).Where(Function(t) t.Kind <> TokenKind.Space).ToList()
        If lstWords.Count < 3 OrElse Not (lstWords(0).IsWord("UPDATE") OrElse lstWords(0).IsWord("INSERT") OrElse lstWords(0).IsWord("DELETE")) Then Return Nothing
        Return lstWords.Skip(1).FirstOrDefault(Function(t) t.Name IsNot Nothing AndAlso Not t.IsWord("INTO") AndAlso Not t.IsWord("FROM"))?.Name
    End Function

    Private Function DescribeColumns(rdr As SqliteDataReader, lstRows As List(Of Object()), strTarget As String) As List(Of ResultColumn)
        Dim lstColumns As New List(Of ResultColumn)
        Dim dtSchema As Data.DataTable = rdr.GetSchemaTable()
        For i As Integer = 0 To rdr.FieldCount - 1
            Dim rcColumn As New ResultColumn With {.Name = rdr.GetName(i)}
            Dim strTable As String = TryCast(dtSchema.Rows(i)("BaseTableName"), String)
            Dim strColumn As String = TryCast(dtSchema.Rows(i)("BaseColumnName"), String)
            Dim strDeclared As String = Nothing
            If Not String.IsNullOrEmpty(strTable) AndAlso Not String.IsNullOrEmpty(strColumn) Then
                strDeclared = DeclaredType(strTable, strColumn)
            ElseIf strTarget IsNot Nothing Then
                strDeclared = DeclaredType(strTarget, rcColumn.Name)
            End If
            If strDeclared IsNot Nothing Then
                SetKind(rcColumn, strDeclared, lstRows, i)
            Else
                ' With no rows, or only nulls, the column falls through to NVarChar, so a MAX over
                ' an empty table comes back as text here, whereas SQL Server types a computed
                ' column from its expression and would still give a number.
                Dim lstValues = lstRows.Select(Function(r) r(i)).Where(Function(v) Not TypeOf v Is DBNull).ToList()
                Dim dtmDummy As Date
                If lstValues.Count > 0 AndAlso lstValues.All(Function(v) TypeOf v Is Long) Then
                    rcColumn.Kind = If(lstValues.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), SqlKind.Int4, SqlKind.Int8)
                ElseIf lstValues.Count > 0 AndAlso lstValues.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then
                    rcColumn.Kind = SqlKind.Float
                ElseIf lstValues.Count > 0 AndAlso lstValues.All(Function(v) TypeOf v Is String AndAlso TryParseDate(CStr(v), dtmDummy)) Then
                    rcColumn.Kind = SqlKind.DateTime
                Else
                    rcColumn.Kind = SqlKind.NVarChar
                End If
            End If
            lstColumns.Add(rcColumn)
        Next
        Return lstColumns
    End Function

    Private Shared Sub SetKind(rcColumn As ResultColumn, strDeclared As String, lstRows As List(Of Object()), intOrdinal As Integer)
        Dim strType As String = strDeclared.ToLowerInvariant()
        Dim intParen As Integer = strType.IndexOf("("c)
        Dim strBase As String = If(intParen >= 0, strType.Substring(0, intParen), strType).Trim()
        Select Case strBase
            Case "bigint" : rcColumn.Kind = SqlKind.Int8
            Case "int" : rcColumn.Kind = SqlKind.Int4
            Case "integer"
                ' An IDENTITY column, declared INTEGER for SQLite.
                rcColumn.Kind = If(lstRows.All(Function(r) TypeOf r(intOrdinal) Is DBNull OrElse Math.Abs(Convert.ToInt64(r(intOrdinal))) <= Integer.MaxValue), SqlKind.Int4, SqlKind.Int8)
            Case "smallint" : rcColumn.Kind = SqlKind.Int2
            Case "tinyint" : rcColumn.Kind = SqlKind.Int1
            Case "bit" : rcColumn.Kind = SqlKind.Bit
            Case "decimal", "numeric"
                rcColumn.Kind = SqlKind.Decimal
                Dim astrArgs = If(intParen >= 0, strType.Substring(intParen + 1).TrimEnd(")"c).Split(","c), New String() {})
                rcColumn.Scale = If(astrArgs.Length > 1, CInt(astrArgs(1).Trim()), 0)
            Case "money", "smallmoney" : rcColumn.Kind = SqlKind.Money
            Case "float", "real", "double" : rcColumn.Kind = SqlKind.Float
            Case "datetime", "datetime2", "smalldatetime", "date" : rcColumn.Kind = SqlKind.DateTime
            Case "uniqueidentifier" : rcColumn.Kind = SqlKind.Guid
            ' char, varchar, text, binary, varbinary, time and any other type not listed above are
            ' all described as NVarChar, and date as DateTime, where SQL Server describes each
            ' with its own type.
            Case Else : rcColumn.Kind = SqlKind.NVarChar
        End Select
    End Sub

    Private Function DeclaredType(strTable As String, strColumn As String) As String
        Dim strKey As String = strTable & "." & strColumn
        Dim strType As String = Nothing
        If m_dicColumnTypes.TryGetValue(strKey, strType) Then Return strType
        Using cmd = Connection.CreateCommand()
            cmd.CommandText = "SELECT name, type FROM pragma_table_info(@table)"
            cmd.Parameters.AddWithValue("@table", strTable)
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    m_dicColumnTypes(strTable & "." & rdr.GetString(0)) = rdr.GetString(1)
                End While
            End Using
        End Using
        m_dicColumnTypes.TryGetValue(strKey, strType)
        Return strType
    End Function

    ''' <summary>
    ''' Each date-time column is kept in the one stored form by a trigger, whatever form the
    ''' statement wrote it in.
    ''' </summary>
    Private Sub CreateTable(lstStatement As List(Of SqlToken))
        Dim strTable As String = Nothing
        Dim lstDateColumns As New List(Of String)
        Run(TranslateCreateTable(lstStatement, strTable, lstDateColumns))
        If lstDateColumns.Count > 0 Then
            Dim strSet As String = String.Join(", ", lstDateColumns.Select(Function(c) "[" & c & "] = tds_datetime([" & c & "])"))
            For Each strEvent In {"INSERT", "UPDATE"}
                Run("CREATE TRIGGER [" & strTable & "_dates_" & strEvent & "] AFTER " & strEvent & " ON [" & strTable & "] BEGIN UPDATE [" & strTable & "] SET " & strSet & " WHERE rowid = NEW.rowid; END")
            Next
        End If
        m_dicColumnTypes.Clear()
    End Sub

    Private Sub CreateProcedure(lstStatement As List(Of SqlToken))
        Dim lst = lstStatement.ToList()
        Dim intName As Integer = lst.FindIndex(Function(t) t.IsWord("PROCEDURE") OrElse t.IsWord("PROC")) + 1
        While lst(intName).Kind = TokenKind.Space
            intName += 1
        End While
        Dim intAs As Integer = lst.FindIndex(intName, Function(t) t.IsWord("AS"))
        Dim strName As String = ProcedureName(lst.GetRange(intName, intAs - intName))
        Dim strParams As String = Join(lst.GetRange(intName + 1, intAs - intName - 1)).Trim()
        If strParams.StartsWith("(") AndAlso strParams.EndsWith(")") Then strParams = strParams.Substring(1, strParams.Length - 2)
        Using cmd = Connection.CreateCommand()
            ' OR REPLACE lets a second CREATE PROCEDURE with the same name quietly overwrite the
            ' first, where SQL Server fails because the object already exists.
            cmd.CommandText = "INSERT OR REPLACE INTO __procedures (name, parameters, body) VALUES (@name, @parameters, @body)"
            cmd.Parameters.AddWithValue("@name", strName)
            cmd.Parameters.AddWithValue("@parameters", strParams)
            cmd.Parameters.AddWithValue("@body", Join(lst.GetRange(intAs + 1, lst.Count - intAs - 1)))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The last part of a possibly qualified name: [PCS].[dbo].[Proc] gives Proc.
    ''' </summary>
    Public Shared Function ProcedureName(lstTokens As List(Of SqlToken)) As String
        Dim strName As String = Nothing
        For Each tk In lstTokens
            If tk.Kind = TokenKind.Space AndAlso strName IsNot Nothing Then Exit For
            If tk.Name IsNot Nothing Then strName = tk.Name
        Next
        Return strName
    End Function

    Public Function FindProcedure(strName As String) As StoredProcedure
        Using cmd = Connection.CreateCommand()
            cmd.CommandText = "SELECT name, parameters, body FROM __procedures WHERE name = @name"
            cmd.Parameters.AddWithValue("@name", strName)
            Using rdr = cmd.ExecuteReader()
                If Not rdr.Read() Then Return Nothing
                Dim spProc As New StoredProcedure With {.Name = rdr.GetString(0), .Body = rdr.GetString(2)}
                For Each lstPart In SplitAtCommas(Tokenize(rdr.GetString(1)).Where(Function(t) t.Kind <> TokenKind.Space)).Where(Function(p) p.Count > 1)
                    Dim ppParam As New ProcedureParameter With {.Name = lstPart(0).Value, .TypeName = lstPart(1).Value.ToLowerInvariant()}
                    Dim lstNumbers = lstPart.Where(Function(t) t.Kind = TokenKind.Number).Select(Function(t) CInt(t.Value)).ToList()
                    If ppParam.TypeName = "decimal" OrElse ppParam.TypeName = "numeric" Then
                        ppParam.Precision = If(lstNumbers.Count > 0, lstNumbers(0), 18)
                        ppParam.Scale = If(lstNumbers.Count > 1, lstNumbers(1), 0)
                    ElseIf lstNumbers.Count > 0 AndAlso lstPart.Count > 2 AndAlso lstPart(2).IsSymbol("(") Then
                        ppParam.Size = lstNumbers(0)
                    End If
                    ppParam.IsOutput = lstPart.Any(Function(t) t.IsWord("OUTPUT") OrElse t.IsWord("OUT"))
                    ppParam.HasDefault = lstPart.Any(Function(t) t.IsSymbol("="))
                    spProc.Parameters.Add(ppParam)
                Next
                Return spProc
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Runs a procedure's body with its parameters bound from the given values by name;
    ''' a parameter without a default must be given one.
    ''' </summary>
    Public Sub ExecuteProcedure(spProc As StoredProcedure, dicArgs As Dictionary(Of String, Object), lstResults As List(Of StatementResult))
        Dim dicParams As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each ppParam In spProc.Parameters
            Dim objValue As Object = Nothing
            If Not dicArgs.TryGetValue(ppParam.Name, objValue) AndAlso Not ppParam.HasDefault Then
                Throw New InvalidOperationException("Procedure or function '" & spProc.Name & "' expects parameter '" & ppParam.Name & "', which was not supplied.")
            End If
            ' A parameter that is left out but has a default gets NULL: the default written in the
            ' declaration is never used, unlike SQL Server, which binds that default. Output
            ' parameters pass no value back to the caller either.
            dicParams(ppParam.Name) = If(objValue, DBNull.Value)
        Next
        Execute(spProc.Body, dicParams, lstResults)
    End Sub

    ''' <summary>
    ''' EXEC name value, ... or EXEC name @p = value, ... in a batch.
    ''' </summary>
    Private Sub ExecuteStatement(lstWords As List(Of SqlToken), dicParams As Dictionary(Of String, Object), lstResults As List(Of StatementResult))
        Dim intArgs As Integer = 1
        While intArgs < lstWords.Count AndAlso (lstWords(intArgs).Name IsNot Nothing OrElse lstWords(intArgs).IsSymbol("."))
            intArgs += 1
        End While
        Dim strName As String = ProcedureName(lstWords.GetRange(1, intArgs - 1))
        If strName.Equals("sp_tablecollations_100", StringComparison.OrdinalIgnoreCase) Then
            lstResults.Add(TableCollations(ProcedureName(Tokenize(lstWords(intArgs).Value.Trim("'"c)))))
            Return
        End If
        Dim spProc As StoredProcedure = FindProcedure(strName)
        If spProc Is Nothing Then Throw New InvalidOperationException("Could not find stored procedure '" & strName & "'.")
        Dim dicArgs As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim lstArgs = SplitAtCommas(lstWords.Skip(intArgs))
        For intIndex As Integer = 0 To lstArgs.Count - 1
            Dim lstArg = lstArgs(intIndex)
            If lstArg.Count = 0 Then Continue For
            Dim strParam As String = If(intIndex < spProc.Parameters.Count, spProc.Parameters(intIndex).Name, Nothing)
            If lstArg.Count > 2 AndAlso lstArg(0).Kind = TokenKind.Variable AndAlso lstArg(1).IsSymbol("=") Then
                strParam = lstArg(0).Value
                lstArg = lstArg.Skip(2).ToList()
            End If
            Dim srValue As StatementResult = RunStatement("SELECT " & Join(lstArg), dicParams, 0)
            dicArgs(strParam) = srValue.Rows(0)(0)
        Next
        ExecuteProcedure(spProc, dicArgs, lstResults)
    End Sub

    ''' <summary>
    ''' What SqlBulkCopy asks before it copies: one row per column of the table; no column
    ''' carries a collation of its own.
    ''' </summary>
    Private Function TableCollations(strTable As String) As StatementResult
        ' SQL Server reports each character column's collation in these rows; here both collation
        ' columns are always null.
        Dim srResult As New StatementResult With {.Command = &HC1, .HasCount = True, .Columns = New List(Of ResultColumn) From {
            New ResultColumn With {.Name = "colid", .Kind = SqlKind.Int4},
            New ResultColumn With {.Name = "name", .Kind = SqlKind.NVarChar},
            New ResultColumn With {.Name = "tds_collation", .Kind = SqlKind.NVarChar},
            New ResultColumn With {.Name = "collation", .Kind = SqlKind.NVarChar}}}
        Using cmd = Connection.CreateCommand()
            cmd.CommandText = "SELECT cid + 1, name FROM pragma_table_info(@table)"
            cmd.Parameters.AddWithValue("@table", strTable)
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    srResult.Rows.Add({rdr.GetInt64(0), rdr.GetString(1), DBNull.Value, DBNull.Value})
                End While
            End Using
        End Using
        srResult.RowCount = srResult.Rows.Count
        Return srResult
    End Function

    ''' <summary>
    ''' SQLite rejects a BEGIN while a transaction is already open, where SQL Server nests
    ''' transactions and counts them, so InTransaction and tds_trancount only ever report one level.
    ''' </summary>
    Public Sub BeginTransaction()
        Run("BEGIN")
    End Sub

    Public Sub Commit()
        Run("COMMIT")
    End Sub

    Public Sub Rollback()
        ' With no transaction open this returns quietly, where a ROLLBACK in SQL Server raises an
        ' error.
        If Not InTransaction() Then Return
        Run("ROLLBACK")
    End Sub

    Public Function InTransaction() As Boolean
        Return Not SQLitePCL.raw.sqlite3_get_autocommit(Connection.Handle) <> 0
    End Function

End Class
