' Part of the SQL Server stand-in: splits T-SQL batches into statements and rewrites each
' statement into SQLite's dialect.
Imports System.Globalization

Public Enum TokenKind
    Space
    Word
    QuotedName
    Text
    Number
    Variable
    Symbol
End Enum

Public Class SqlToken
    Public Kind As TokenKind
    Public Value As String

    Public Sub New(tkKind As TokenKind, strValue As String)
        Kind = tkKind
        Value = strValue
    End Sub

    ''' <summary>
    ''' The name of a word or a [bracketed] name, without brackets; Nothing for other tokens.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            If Kind = TokenKind.Word Then Return Value
            If Kind = TokenKind.QuotedName Then Return Value.Substring(1, Value.Length - 2)
            Return Nothing
        End Get
    End Property

    Public Function IsWord(strWord As String) As Boolean
        Return Kind = TokenKind.Word AndAlso String.Equals(Value, strWord, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function IsSymbol(strSymbol As String) As Boolean
        Return Kind = TokenKind.Symbol AndAlso Value = strSymbol
    End Function

    Public Overrides Function ToString() As String
        Return Value
    End Function
End Class

Public Module SqlTranslator

    Public Function Tokenize(strSql As String) As List(Of SqlToken)
        Dim lstTokens As New List(Of SqlToken)
        Dim i As Integer = 0
        While i < strSql.Length
            Dim c As Char = strSql(i)
            Dim intStart As Integer = i
            If Char.IsWhiteSpace(c) Then
                While i < strSql.Length AndAlso Char.IsWhiteSpace(strSql(i))
                    i += 1
                End While
                lstTokens.Add(New SqlToken(TokenKind.Space, " "))
            ElseIf c = "-"c AndAlso i + 1 < strSql.Length AndAlso strSql(i + 1) = "-"c Then
                While i < strSql.Length AndAlso strSql(i) <> vbLf
                    i += 1
                End While
                lstTokens.Add(New SqlToken(TokenKind.Space, " "))
            ElseIf c = "/"c AndAlso i + 1 < strSql.Length AndAlso strSql(i + 1) = "*"c Then
                Dim intEnd As Integer = strSql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(intEnd < 0, strSql.Length, intEnd + 2)
                lstTokens.Add(New SqlToken(TokenKind.Space, " "))
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < strSql.Length AndAlso strSql(i + 1) = "'"c) Then
                ' N'...' is the same text to SQLite.
                If c <> "'"c Then i += 1
                Dim sbText As New StringBuilder("'")
                i += 1
                While i < strSql.Length
                    If strSql(i) = "'"c Then
                        If i + 1 < strSql.Length AndAlso strSql(i + 1) = "'"c Then
                            sbText.Append("''")
                            i += 2
                            Continue While
                        End If
                        Exit While
                    End If
                    sbText.Append(strSql(i))
                    i += 1
                End While
                i += 1
                lstTokens.Add(New SqlToken(TokenKind.Text, sbText.Append("'").ToString()))
            ElseIf c = "["c Then
                ' The first ] closes the name, so a doubled ]] inside brackets is not read as one
                ' ], as SQL Server reads it.
                Dim intEnd As Integer = strSql.IndexOf("]"c, i)
                If intEnd < 0 Then intEnd = strSql.Length - 1
                i = intEnd + 1
                lstTokens.Add(New SqlToken(TokenKind.QuotedName, strSql.Substring(intStart, i - intStart)))
            ElseIf c = """"c Then
                ' Likewise the first closing quote ends a quoted name, where SQL Server reads a
                ' doubled quote inside as one quote.
                Dim intEnd As Integer = strSql.IndexOf(""""c, i + 1)
                If intEnd < 0 Then intEnd = strSql.Length - 1
                i = intEnd + 1
                lstTokens.Add(New SqlToken(TokenKind.QuotedName, "[" & strSql.Substring(intStart + 1, i - intStart - 2) & "]"))
            ElseIf c = "@"c Then
                i += 1
                While i < strSql.Length AndAlso (Char.IsLetterOrDigit(strSql(i)) OrElse strSql(i) = "_"c OrElse strSql(i) = "@"c OrElse strSql(i) = "#"c)
                    i += 1
                End While
                lstTokens.Add(New SqlToken(TokenKind.Variable, strSql.Substring(intStart, i - intStart)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < strSql.Length AndAlso Char.IsDigit(strSql(i + 1))) Then
                While i < strSql.Length AndAlso (Char.IsDigit(strSql(i)) OrElse strSql(i) = "."c OrElse
                      ((strSql(i) = "E"c OrElse strSql(i) = "e"c) AndAlso i + 1 < strSql.Length AndAlso (Char.IsDigit(strSql(i + 1)) OrElse strSql(i + 1) = "-"c)) OrElse
                      (strSql(i) = "-"c AndAlso (strSql(i - 1) = "E"c OrElse strSql(i - 1) = "e"c)))
                    i += 1
                End While
                lstTokens.Add(New SqlToken(TokenKind.Number, strSql.Substring(intStart, i - intStart)))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                While i < strSql.Length AndAlso (Char.IsLetterOrDigit(strSql(i)) OrElse strSql(i) = "_"c OrElse strSql(i) = "#"c OrElse strSql(i) = "$"c)
                    i += 1
                End While
                lstTokens.Add(New SqlToken(TokenKind.Word, strSql.Substring(intStart, i - intStart)))
            Else
                i += 1
                lstTokens.Add(New SqlToken(TokenKind.Symbol, c.ToString()))
            End If
        End While
        Return lstTokens
    End Function

    Private ReadOnly ms_astrStatementWords As String() = {"INSERT", "UPDATE", "DELETE", "CREATE", "DROP", "ALTER", "EXEC", "EXECUTE", "BEGIN", "COMMIT", "ROLLBACK", "DECLARE", "TRUNCATE"}

    ''' <summary>
    ''' Splits a batch at ';' and where a new statement begins without one, as T-SQL allows:
    ''' "INSERT ... VALUES (...) SELECT SCOPE_IDENTITY()" is two statements.
    ''' </summary>
    Public Function SplitStatements(lstTokens As List(Of SqlToken)) As List(Of List(Of SqlToken))
        Dim lstStatements As New List(Of List(Of SqlToken))
        Dim lstCurrent As New List(Of SqlToken)
        Dim intDepth As Integer = 0
        Dim strFirst As String = Nothing
        Dim blnValuesSeen As Boolean = False
        Dim tkPrevious As SqlToken = Nothing
        For Each tk In lstTokens
            If tk.IsSymbol("(") Then intDepth += 1
            If tk.IsSymbol(")") Then intDepth -= 1
            If intDepth = 0 AndAlso tk.IsSymbol(";") Then
                AddStatement(lstStatements, lstCurrent)
                lstCurrent = New List(Of SqlToken)
                strFirst = Nothing
                blnValuesSeen = False
                tkPrevious = Nothing
                Continue For
            End If
            If intDepth = 0 AndAlso tk.Kind = TokenKind.Word AndAlso strFirst IsNot Nothing AndAlso strFirst <> "CREATE" Then
                Dim strWord As String = tk.Value.ToUpperInvariant()
                Dim blnStarts As Boolean = (ms_astrStatementWords.Contains(strWord) AndAlso
                    Not (strWord = "DELETE" AndAlso tkPrevious IsNot Nothing AndAlso tkPrevious.IsWord("ON"))) OrElse
                    (strWord = "SET" AndAlso strFirst <> "UPDATE")
                If strWord = "SELECT" Then
                    blnStarts = Not (tkPrevious IsNot Nothing AndAlso (tkPrevious.IsWord("UNION") OrElse tkPrevious.IsWord("ALL") OrElse tkPrevious.IsWord("EXCEPT") OrElse tkPrevious.IsWord("INTERSECT") OrElse tkPrevious.IsSymbol("("))) AndAlso
                        Not (strFirst = "INSERT" AndAlso Not blnValuesSeen)
                End If
                If blnStarts Then
                    AddStatement(lstStatements, lstCurrent)
                    lstCurrent = New List(Of SqlToken)
                    strFirst = Nothing
                    blnValuesSeen = False
                End If
            End If
            If strFirst Is Nothing AndAlso tk.Kind = TokenKind.Word Then strFirst = tk.Value.ToUpperInvariant()
            If tk.IsWord("VALUES") Then blnValuesSeen = True
            lstCurrent.Add(tk)
            If tk.Kind <> TokenKind.Space Then tkPrevious = tk
        Next
        AddStatement(lstStatements, lstCurrent)
        Return lstStatements
    End Function

    Private Sub AddStatement(lstStatements As List(Of List(Of SqlToken)), lstStatement As List(Of SqlToken))
        If lstStatement.Any(Function(tk) tk.Kind <> TokenKind.Space) Then lstStatements.Add(lstStatement)
    End Sub

    ''' <summary>
    ''' The parts of a list (arguments, columns, parameters) between its commas outside parentheses.
    ''' </summary>
    Public Function SplitAtCommas(lstTokens As IEnumerable(Of SqlToken)) As List(Of List(Of SqlToken))
        Dim lstParts As New List(Of List(Of SqlToken)) From {New List(Of SqlToken)}
        Dim intDepth As Integer = 0
        For Each tk In lstTokens
            If tk.IsSymbol("(") Then intDepth += 1
            If tk.IsSymbol(")") Then intDepth -= 1
            If intDepth = 0 AndAlso tk.IsSymbol(",") Then
                lstParts.Add(New List(Of SqlToken))
            Else
                lstParts.Last().Add(tk)
            End If
        Next
        Return lstParts
    End Function

    Public Function Join(lstTokens As IEnumerable(Of SqlToken)) As String
        Return String.Concat(lstTokens.Select(Function(tk) tk.Value)).Trim()
    End Function

    Private Function NextIndex(lstTokens As List(Of SqlToken), intIndex As Integer) As Integer
        Dim i As Integer = intIndex + 1
        While i < lstTokens.Count AndAlso lstTokens(i).Kind = TokenKind.Space
            i += 1
        End While
        Return i
    End Function

    Private Function Closing(lstTokens As List(Of SqlToken), intOpen As Integer) As Integer
        Dim intDepth As Integer = 0
        For i As Integer = intOpen To lstTokens.Count - 1
            If lstTokens(i).IsSymbol("(") Then intDepth += 1
            If lstTokens(i).IsSymbol(")") Then
                intDepth -= 1
                If intDepth = 0 Then Return i
            End If
        Next
        Return lstTokens.Count - 1
    End Function

    ''' <summary>
    ''' Rewrites one T-SQL statement for SQLite.
    ''' </summary>
    Public Function Translate(lstStatement As List(Of SqlToken)) As String
        Dim lst As New List(Of SqlToken)(lstStatement)
        Dim strLimit As String = Nothing
        Dim lstReturning As List(Of SqlToken) = Nothing
        Dim i As Integer = 0
        While i < lst.Count
            Dim tk As SqlToken = lst(i)
            Dim j As Integer = NextIndex(lst, i)
            If tk.Kind = TokenKind.Word OrElse tk.Kind = TokenKind.QuotedName Then
                If String.Equals(tk.Name, "dbo", StringComparison.OrdinalIgnoreCase) AndAlso j < lst.Count AndAlso lst(j).IsSymbol(".") Then
                    lst.RemoveRange(i, j - i + 1)
                    Continue While
                End If
            End If
            If tk.Kind = TokenKind.Symbol AndAlso "<>!".Contains(tk.Value) AndAlso j < lst.Count AndAlso (lst(j).IsSymbol("=") OrElse (tk.Value = "<" AndAlso lst(j).IsSymbol(">"))) Then
                lst(i) = New SqlToken(TokenKind.Symbol, tk.Value & lst(j).Value)
                lst.RemoveRange(i + 1, j - i)
            ElseIf tk.Kind = TokenKind.Variable AndAlso tk.Value.Equals("@@IDENTITY", StringComparison.OrdinalIgnoreCase) Then
                lst(i) = New SqlToken(TokenKind.Word, "last_insert_rowid()")
            ElseIf tk.Kind = TokenKind.Variable AndAlso tk.Value.Equals("@@TRANCOUNT", StringComparison.OrdinalIgnoreCase) Then
                lst(i) = New SqlToken(TokenKind.Word, "tds_trancount()")
            ElseIf tk.IsWord("SCOPE_IDENTITY") OrElse tk.IsWord("GETDATE") Then
                Dim k As Integer = NextIndex(lst, j)
                If j < lst.Count AndAlso lst(j).IsSymbol("(") AndAlso k < lst.Count AndAlso lst(k).IsSymbol(")") Then
                    ' SCOPE_IDENTITY() and @@IDENTITY both become last_insert_rowid(), which
                    ' SQLite gives as 0 when its connection has inserted no row, where SQL Server
                    ' gives NULL.
                    lst(i) = New SqlToken(TokenKind.Word, If(tk.IsWord("GETDATE"), "tds_now()", "last_insert_rowid()"))
                    lst.RemoveRange(i + 1, k - i)
                End If
            ElseIf tk.IsWord("CONVERT") AndAlso j < lst.Count AndAlso lst(j).IsSymbol("(") Then
                ' CONVERT(DATETIME, x, style) gives the stored date-time form of x.
                Dim intType As Integer = NextIndex(lst, j)
                Dim intClose As Integer = Closing(lst, j)
                If intType < lst.Count AndAlso (lst(intType).IsWord("DATETIME") OrElse lst(intType).IsWord("DATETIME2") OrElse lst(intType).IsWord("DATE")) Then
                    Dim intFirst As Integer = NextIndex(lst, intType) + 1
                    Dim lstArgs = SplitAtCommas(lst.GetRange(intFirst, intClose - intFirst))
                    Dim lstNew As New List(Of SqlToken) From {New SqlToken(TokenKind.Word, "tds_datetime"), New SqlToken(TokenKind.Symbol, "(")}
                    ' Only the first argument reaches tds_datetime: the style number, which in SQL
                    ' Server picks how text is read, is dropped, and CONVERT to any type other
                    ' than these three is left as written.
                    lstNew.AddRange(lstArgs(0))
                    lstNew.Add(New SqlToken(TokenKind.Symbol, ")"))
                    lst.RemoveRange(i, intClose - i + 1)
                    lst.InsertRange(i, lstNew)
                    i += 2
                    Continue While
                End If
            ElseIf tk.IsWord("TOP") Then
                ' TOP n becomes LIMIT n at the end; TOP 100 PERCENT is dropped.
                Dim intEnd As Integer = j
                Dim strCount As String
                If j < lst.Count AndAlso lst(j).IsSymbol("(") Then
                    intEnd = Closing(lst, j)
                    strCount = Join(lst.GetRange(j + 1, intEnd - j - 1))
                Else
                    strCount = lst(j).Value
                End If
                Dim k As Integer = NextIndex(lst, intEnd)
                ' Any TOP ... PERCENT, not only 100 PERCENT, is removed with no LIMIT, so every
                ' row comes back, where SQL Server returns just that share of the rows.
                If k < lst.Count AndAlso lst(k).IsWord("PERCENT") Then
                    intEnd = k
                Else
                    strLimit = strCount
                End If
                lst.RemoveRange(i, intEnd - i + 1)
                Continue While
            ElseIf tk.IsWord("OUTPUT") Then
                ' UPDATE ... OUTPUT INSERTED.a, INSERTED.b WHERE ... becomes ... RETURNING a, b.
                Dim k As Integer = i + 1
                While k < lst.Count AndAlso Not lst(k).IsWord("WHERE") AndAlso Not lst(k).IsWord("VALUES") AndAlso Not lst(k).IsWord("FROM")
                    k += 1
                End While
                lstReturning = New List(Of SqlToken)
                For n As Integer = i + 1 To k - 1
                    ' INSERTED. and DELETED. prefixes are both dropped, so in an UPDATE a DELETED
                    ' column gives the new value through SQLite's RETURNING, whereas SQL Server
                    ' gives the value from before the update.
                    If lst(n).IsWord("INSERTED") OrElse lst(n).IsWord("DELETED") Then
                        n += 1
                    Else
                        lstReturning.Add(lst(n))
                    End If
                Next
                lst.RemoveRange(i, k - i)
                Continue While
            ElseIf tk.IsWord("DELETE") AndAlso j < lst.Count AndAlso Not lst(j).IsWord("FROM") Then
                lst.Insert(i + 1, New SqlToken(TokenKind.Word, " FROM"))
            End If
            i += 1
        End While
        Dim strSql As String = Join(lst)
        If lstReturning IsNot Nothing Then
            strSql &= " RETURNING " & Join(lstReturning)
        End If
        If strLimit IsNot Nothing Then strSql &= " LIMIT " & strLimit
        Return strSql
    End Function

    ''' <summary>
    ''' Rewrites CREATE TABLE for SQLite: the declared types stay, so that results keep their SQL
    ''' Server types; IDENTITY becomes INTEGER PRIMARY KEY AUTOINCREMENT, and text compares
    ''' without regard to case. Date-time columns are given back in lstDateColumns.
    ''' </summary>
    Public Function TranslateCreateTable(lstStatement As List(Of SqlToken), ByRef strTable As String, lstDateColumns As List(Of String)) As String
        Dim lst = lstStatement.Where(Function(t) t.Kind <> TokenKind.Space).ToList()
        Dim intOpen As Integer = lst.FindIndex(Function(t) t.IsSymbol("("))
        Dim intClose As Integer = Closing(lst, intOpen)
        strTable = lst.GetRange(0, intOpen).Where(Function(t) t.Name IsNot Nothing).Last().Name
        Dim lstColumns = SplitAtCommas(lst.GetRange(intOpen + 1, intClose - intOpen - 1))
        Dim lstDefs As New List(Of String)
        For Each lstColumn In lstColumns
            If lstColumn.Count = 0 Then Continue For
            If lstColumn(0).IsWord("CONSTRAINT") OrElse lstColumn(0).IsWord("PRIMARY") Then
                lstDefs.Add(String.Join(" ", lstColumn.Select(Function(t) t.Value)))
                Continue For
            End If
            Dim strName As String = lstColumn(0).Name
            Dim k As Integer = 1
            Dim sbType As New StringBuilder(lstColumn(k).Value)
            k += 1
            If k < lstColumn.Count AndAlso lstColumn(k).IsSymbol("(") Then
                Dim intEnd As Integer = Closing(lstColumn, k)
                sbType.Append(String.Concat(lstColumn.GetRange(k, intEnd - k + 1).Select(Function(t) t.Value)))
                k = intEnd + 1
            End If
            Dim strType As String = sbType.ToString()
            Dim blnIdentity As Boolean = False
            Dim blnPrimary As Boolean = False
            Dim lstRest As New List(Of String)
            While k < lstColumn.Count
                If lstColumn(k).IsWord("IDENTITY") Then
                    blnIdentity = True
                    Dim n As Integer = k + 1
                    ' The seed and increment of IDENTITY(seed, increment) are skipped;
                    ' AUTOINCREMENT numbers new rows from one above the largest key so far, where
                    ' SQL Server starts at the seed and steps by the increment.
                    If n < lstColumn.Count AndAlso lstColumn(n).IsSymbol("(") Then k = Closing(lstColumn, n)
                ElseIf lstColumn(k).IsWord("PRIMARY") Then
                    blnPrimary = True
                    k += 1
                ElseIf lstColumn(k).IsWord("CLUSTERED") OrElse lstColumn(k).IsWord("NONCLUSTERED") Then
                Else
                    lstRest.Add(lstColumn(k).Value)
                End If
                k += 1
            End While
            Dim strLower As String = strType.ToLowerInvariant()
            If strLower.StartsWith("datetime") OrElse strLower.StartsWith("date") OrElse strLower.StartsWith("smalldatetime") Then lstDateColumns.Add(strName)
            Dim strDef As String
            If blnIdentity Then
                strDef = "[" & strName & "] INTEGER PRIMARY KEY AUTOINCREMENT " & String.Join(" ", lstRest)
            Else
                strDef = "[" & strName & "] " & strType & " " & String.Join(" ", lstRest) & If(blnPrimary, " PRIMARY KEY", "")
                ' NOCASE in SQLite folds only ASCII letters, so accented text still compares by
                ' case, unlike a case-insensitive SQL Server collation.
                If strLower.Contains("char") OrElse strLower.Contains("text") Then strDef &= " COLLATE NOCASE"
            End If
            lstDefs.Add(strDef.Trim())
        Next
        Return "CREATE TABLE [" & strTable & "] (" & String.Join(", ", lstDefs) & ")"
    End Function

    Private ReadOnly ms_astrDateFormats As String() = {"yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd hh:mm:ss tt", "yyyy-MM-dd h:mm:ss tt", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyyMMdd"}

    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"

    Public Function TryParseDate(strText As String, ByRef dtmValue As Date) As Boolean
        Return Date.TryParseExact(strText.Trim(), ms_astrDateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, dtmValue)
    End Function

    ''' <summary>
    ''' The one stored form of a date-time, so that =, BETWEEN, MIN and ORDER BY compare right.
    ''' Text that is not a date is given back as it is.
    ''' </summary>
    Public Function NormalizeDate(objValue As Object) As Object
        If objValue Is Nothing OrElse TypeOf objValue Is DBNull Then Return objValue
        Dim dtmValue As Date
        If TypeOf objValue Is String AndAlso TryParseDate(CStr(objValue), dtmValue) Then Return dtmValue.ToString(DateFormat, CultureInfo.InvariantCulture)
        Return objValue
    End Function

End Module
