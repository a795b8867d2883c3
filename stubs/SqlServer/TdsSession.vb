' Part of the SQL Server stand-in: one client connection speaking TDS 7.4 (MS-TDS), as much of it
' as Mono's System.Data.SqlClient uses: PRELOGIN without encryption, LOGIN7, SQL batches, RPC
' calls (sp_executesql and procedures by name), transaction manager requests and bulk load.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics

Public Class TdsSession

    Private Const PacketBatch As Byte = &H1
    Private Const PacketRpc As Byte = &H3
    Private Const PacketReply As Byte = &H4
    Private Const PacketAttention As Byte = &H6
    Private Const PacketBulkLoad As Byte = &H7
    Private Const PacketTransaction As Byte = &HE
    Private Const PacketLogin As Byte = &H10
    Private Const PacketPrelogin As Byte = &H12

    Private Const DoneMore As Integer = &H1
    Private Const DoneError As Integer = &H2
    Private Const DoneCount As Integer = &H10
    Private Const DoneAttention As Integer = &H20

    Private Shared ReadOnly ms_abytCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly m_tcpClient As TcpClient
    Private ReadOnly m_stream As NetworkStream
    Private ReadOnly m_strDataFolder As String
    Private m_intPacketSize As Integer = 4096
    Private m_catalog As Catalog
    Private m_lngTransaction As Long
    Private m_bulkTarget As BulkTarget

    Public Sub New(tcpClient As TcpClient, strDataFolder As String)
        m_tcpClient = tcpClient
        m_stream = tcpClient.GetStream()
        m_strDataFolder = strDataFolder
    End Sub

    Public Sub Run()
        Try
            Do
                Dim bytType As Byte, blnReset As Boolean
                Dim abytPayload As Byte() = ReadMessage(bytType, blnReset)
                If abytPayload Is Nothing Then Exit Do
                ' Both reset bits roll back the open transaction, though TDS's 0x10 bit asks for a
                ' reset that keeps the transaction open; besides the rollback nothing is reset
                ' here, where SQL Server also restores session settings.
                If blnReset AndAlso m_catalog IsNot Nothing Then
                    m_catalog.Rollback()
                    m_lngTransaction = 0
                End If
                Select Case bytType
                    Case PacketPrelogin : SendPrelogin()
                    Case PacketLogin : Login(abytPayload)
                    Case PacketBatch : Batch(abytPayload)
                    Case PacketRpc : Rpc(abytPayload)
                    Case PacketTransaction : TransactionRequest(abytPayload)
                    Case PacketBulkLoad : BulkLoad(abytPayload)
                    Case PacketAttention
                        Dim twReply As New TokenWriter()
                        twReply.Done(&HFD, DoneAttention, 0, 0)
                        Send(twReply)
                    Case Else
                        Log("unknown packet type " & bytType)
                        Exit Do
                End Select
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As Exception
            Log("session ended: " & ex.ToString())
        Finally
            If m_catalog IsNot Nothing Then m_catalog.Dispose()
            m_tcpClient.Close()
        End Try
    End Sub

    Private Shared Sub Log(strText As String)
        If Program.Verbose Then Console.WriteLine(Date.Now.ToString("HH:mm:ss.fff") & " " & strText)
    End Sub

#Region " Packets "

    Private Function ReadMessage(ByRef bytType As Byte, ByRef blnReset As Boolean) As Byte()
        Dim msPayload As New MemoryStream()
        Dim blnFirst As Boolean = True
        Do
            Dim abytHeader As Byte() = ReadExactly(8)
            If abytHeader Is Nothing Then Return Nothing
            If blnFirst Then
                bytType = abytHeader(0)
                blnReset = (abytHeader(1) And &H18) <> 0
                blnFirst = False
            End If
            Dim intLength As Integer = (CInt(abytHeader(2)) << 8) Or abytHeader(3)
            Dim abytBody As Byte() = ReadExactly(intLength - 8)
            If abytBody Is Nothing Then Return Nothing
            msPayload.Write(abytBody, 0, abytBody.Length)
            If (abytHeader(1) And &H1) <> 0 Then Exit Do
        Loop
        Return msPayload.ToArray()
    End Function

    Private Function ReadExactly(intCount As Integer) As Byte()
        Dim abytData(intCount - 1) As Byte
        Dim intRead As Integer = 0
        While intRead < intCount
            Dim n As Integer = m_stream.Read(abytData, intRead, intCount - intRead)
            If n <= 0 Then Return Nothing
            intRead += n
        End While
        Return abytData
    End Function

    Private Sub Send(twReply As TokenWriter)
        Dim abytData As Byte() = twReply.ToArray()
        Dim intOffset As Integer = 0
        Dim bytPacket As Byte = 1
        Do
            Dim intChunk As Integer = Math.Min(m_intPacketSize - 8, abytData.Length - intOffset)
            Dim blnLast As Boolean = intOffset + intChunk >= abytData.Length
            Dim abytPacket(intChunk + 7) As Byte
            abytPacket(0) = PacketReply
            abytPacket(1) = If(blnLast, CByte(1), CByte(0))
            abytPacket(2) = CByte((intChunk + 8) >> 8)
            abytPacket(3) = CByte((intChunk + 8) And &HFF)
            ' The SPID bytes of the header stay zero, where SQL Server puts the session's id
            ' there.
            abytPacket(6) = bytPacket
            Buffer.BlockCopy(abytData, intOffset, abytPacket, 8, intChunk)
            m_stream.Write(abytPacket, 0, abytPacket.Length)
            intOffset += intChunk
            bytPacket = CByte((bytPacket + 1) And &HFF)
            If blnLast Then Exit Do
        Loop
    End Sub

#End Region

#Region " Login "

    ''' <summary>
    ''' Version 15.0, and "encryption not supported", so the client logs in without TLS.
    ''' </summary>
    Private Sub SendPrelogin()
        Dim aoptions As (Token As Byte, Data As Byte())() = {
            (CByte(0), New Byte() {15, 0, 7, &HD0, 0, 0}),
            (CByte(1), New Byte() {2}),
            (CByte(2), New Byte() {0}),
            (CByte(3), New Byte() {0, 0, 0, 0}),
            (CByte(4), New Byte() {0})}
        Dim twReply As New TokenWriter()
        Dim intOffset As Integer = aoptions.Length * 5 + 1
        For Each opt In aoptions
            twReply.Byte(opt.Token)
            twReply.UInt16BE(intOffset)
            twReply.UInt16BE(opt.Data.Length)
            intOffset += opt.Data.Length
        Next
        twReply.Byte(&HFF)
        For Each opt In aoptions
            twReply.Bytes(opt.Data)
        Next
        Send(twReply)
    End Sub

    ''' <summary>
    ''' Any login is accepted; the database named in it picks the SQLite file.
    ''' </summary>
    Private Sub Login(abytPayload As Byte())
        Dim intPacketSize As Integer = BitConverter.ToInt32(abytPayload, 8)
        Dim intDbOffset As Integer = BitConverter.ToUInt16(abytPayload, 68)
        Dim intDbLength As Integer = BitConverter.ToUInt16(abytPayload, 70)
        Dim strDatabase As String = Encoding.Unicode.GetString(abytPayload, intDbOffset, intDbLength * 2)
        ' An empty name opens master rather than the login's default database, as SQL Server
        ' would.
        If strDatabase = "" Then strDatabase = "master"
        Log("login to " & strDatabase)
        m_catalog = New Catalog(m_strDataFolder, strDatabase)
        If intPacketSize >= 512 AndAlso intPacketSize <= 32767 Then m_intPacketSize = intPacketSize

        Dim twReply As New TokenWriter()
        twReply.EnvChange(1, TokenWriter.BVarChar(strDatabase), TokenWriter.BVarChar("master"))
        twReply.EnvChange(7, TokenWriter.BVarByte(ms_abytCollation), TokenWriter.BVarByte(New Byte() {}))
        twReply.EnvChange(2, TokenWriter.BVarChar("us_english"), TokenWriter.BVarChar(""))
        Dim twAck As New TokenWriter()
        twAck.Byte(1)
        twAck.Bytes(New Byte() {&H74, 0, 0, &H4})
        twAck.BVarCharValue("Microsoft SQL Server")
        twAck.Bytes(New Byte() {15, 0, 7, &HD0})
        twReply.Byte(&HAD)
        twReply.UInt16(twAck.Length)
        twReply.Bytes(twAck.ToArray())
        twReply.EnvChange(4, TokenWriter.BVarChar(m_intPacketSize.ToString()), TokenWriter.BVarChar(m_intPacketSize.ToString()))
        twReply.Done(&HFD, 0, 0, 0)
        Send(twReply)
    End Sub

#End Region

#Region " Requests "

    Private Shared Function SkipHeaders(abytPayload As Byte()) As Integer
        ' ALL_HEADERS: its total length comes first and counts itself.
        Return BitConverter.ToInt32(abytPayload, 0)
    End Function

    Private Sub Batch(abytPayload As Byte())
        Dim intStart As Integer = SkipHeaders(abytPayload)
        Dim strSql As String = Encoding.Unicode.GetString(abytPayload, intStart, abytPayload.Length - intStart)
        Log("batch: " & strSql)
        Dim twReply As New TokenWriter()
        Dim lstResults As New List(Of StatementResult)
        Dim exError As Exception = Nothing
        Try
            If Not BulkStatement(strSql, lstResults) Then m_catalog.Execute(strSql, Nothing, lstResults)
        Catch ex As Exception
            exError = ex
        End Try
        WriteResults(twReply, lstResults, &HFD)
        FinishReply(twReply, exError, &HFD)
        Send(twReply)
    End Sub

    Private Sub FinishReply(twReply As TokenWriter, exError As Exception, intDoneToken As Integer)
        If exError IsNot Nothing Then
            Log("error: " & exError.Message)
            twReply.ErrorToken(exError.Message)
            twReply.Done(intDoneToken, DoneError, 0, 0)
        Else
            twReply.Done(intDoneToken, 0, 0, 0)
        End If
    End Sub

    Private Sub WriteResults(twReply As TokenWriter, lstResults As List(Of StatementResult), intDoneToken As Integer)
        For Each srResult In lstResults
            If srResult.Columns IsNot Nothing Then
                twReply.ColumnMetadata(srResult.Columns, ms_abytCollation)
                For Each aobjRow In srResult.Rows
                    twReply.Row(srResult.Columns, aobjRow)
                Next
            End If
            twReply.Done(intDoneToken, DoneMore Or If(srResult.HasCount, DoneCount, 0), srResult.Command, srResult.RowCount)
        Next
    End Sub

    Private Sub Rpc(abytPayload As Byte())
        Dim prReader As New PayloadReader(abytPayload, SkipHeaders(abytPayload))
        Dim intNameLength As Integer = prReader.UInt16()
        Dim strProc As String
        If intNameLength = &HFFFF Then
            Dim intProcId As Integer = prReader.UInt16()
            ' Only procedure id 10 is known, as sp_executesql; any other id, as sp_prepexec or
            ' sp_execute would send, becomes a name of # and the id that is looked up among the
            ' procedures.
            strProc = If(intProcId = 10, "sp_executesql", "#" & intProcId)
        Else
            strProc = prReader.Unicode(intNameLength)
        End If
        prReader.UInt16()
        Dim lstParams As New List(Of (Name As String, Value As Object, IsOutput As Boolean))
        While prReader.Position < abytPayload.Length
            If abytPayload(prReader.Position) = &HFF OrElse abytPayload(prReader.Position) = &H80 Then Exit While
            Dim strName As String = prReader.Unicode(prReader.Byte())
            Dim bytStatus As Byte = prReader.Byte()
            Dim objValue As Object = prReader.TypedValue()
            lstParams.Add((strName, objValue, (bytStatus And 1) <> 0))
        End While
        Log("rpc " & strProc & ": " & String.Join(", ", lstParams.Select(Function(p) p.Name & "=" & Convert.ToString(p.Value, CultureInfo.InvariantCulture))))

        Dim twReply As New TokenWriter()
        Dim lstResults As New List(Of StatementResult)
        Dim exError As Exception = Nothing
        Try
            If strProc = "sp_executesql" Then
                Dim dicParams As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                ' The statement and the parameter declarations come first; the declarations are
                ' skipped, so values keep the types they were sent with rather than being
                ' converted to the declared types as SQL Server does.
                For Each p In lstParams.Skip(2)
                    dicParams(p.Name) = p.Value
                Next
                m_catalog.Execute(CStr(lstParams(0).Value), dicParams, lstResults)
            ElseIf Catalog.ProcedureName(Tokenize(strProc)).StartsWith("sp_procedure_params_", StringComparison.OrdinalIgnoreCase) Then
                lstResults.Add(ProcedureParameters(CStr(lstParams(0).Value)))
            Else
                Dim spProc As StoredProcedure = m_catalog.FindProcedure(Catalog.ProcedureName(Tokenize(strProc)))
                If spProc Is Nothing Then Throw New InvalidOperationException("Could not find stored procedure '" & strProc & "'.")
                Dim dicArgs As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For intIndex As Integer = 0 To lstParams.Count - 1
                    Dim strName As String = lstParams(intIndex).Name
                    If strName = "" AndAlso intIndex < spProc.Parameters.Count Then strName = spProc.Parameters(intIndex).Name
                    dicArgs(strName) = lstParams(intIndex).Value
                Next
                m_catalog.ExecuteProcedure(spProc, dicArgs, lstResults)
            End If
        Catch ex As Exception
            exError = ex
        End Try
        WriteResults(twReply, lstResults, &HFF)
        If exError Is Nothing Then
            ' On success only a return status of 0 follows, with no RETURNVALUE tokens, so OUTPUT
            ' parameters and a procedure's own RETURN value never reach the client, unlike SQL
            ' Server.
            twReply.Byte(&H79)
            twReply.Int32(0)
        End If
        FinishReply(twReply, exError, &HFE)
        Send(twReply)
    End Sub

    ''' <summary>
    ''' The rowset that SqlCommandBuilder.DeriveParameters reads: the return value, then each
    ''' parameter with its type (as a SqlDbType number), size, precision, scale and direction.
    ''' </summary>
    Private Function ProcedureParameters(strProc As String) As StatementResult
        Dim spProc As StoredProcedure = m_catalog.FindProcedure(Catalog.ProcedureName(Tokenize(strProc)))
        If spProc Is Nothing Then Throw New InvalidOperationException("Could not find stored procedure '" & strProc & "'.")
        Dim srResult As New StatementResult With {.Command = &HC1, .HasCount = True}
        srResult.Columns = New List(Of ResultColumn)
        For Each strColumn In {"PARAMETER_NAME", "PARAMETER_TYPE", "DATA_TYPE", "MANAGED_DATA_TYPE", "CHARACTER_MAXIMUM_LENGTH", "NUMERIC_PRECISION", "NUMERIC_SCALE", "TYPE_CATALOG_NAME", "TYPE_SCHEMA_NAME", "TYPE_NAME", "XML_CATALOGNAME", "XML_SCHEMANAME", "XML_SCHEMACOLLECTIONNAME", "SS_DATETIME_PRECISION"}
            srResult.Columns.Add(New ResultColumn With {.Name = strColumn, .Kind = If(strColumn.EndsWith("NAME"), SqlKind.NVarChar, If(strColumn = "CHARACTER_MAXIMUM_LENGTH", SqlKind.Int4, SqlKind.Int2))})
        Next
        srResult.Rows.Add({"@RETURN_VALUE", 4, 8, 8, DBNull.Value, 10, 0, DBNull.Value, DBNull.Value, "int", DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value})
        For Each ppParam In spProc.Parameters
            Dim intSqlDbType As Integer = SqlDbTypeOf(ppParam.TypeName)
            Dim objLength As Object = If(ppParam.Size > 0, CObj(ppParam.Size * If(ppParam.TypeName.StartsWith("n"), 2, 1)), DBNull.Value)
            srResult.Rows.Add({ppParam.Name, If(ppParam.IsOutput, 2, 1), intSqlDbType, intSqlDbType, objLength,
                               If(ppParam.Precision > 0, CObj(ppParam.Precision), DBNull.Value), If(ppParam.Precision > 0, CObj(ppParam.Scale), DBNull.Value),
                               DBNull.Value, DBNull.Value, ppParam.TypeName, DBNull.Value, DBNull.Value, DBNull.Value,
                               If(intSqlDbType = 4 OrElse intSqlDbType = 33, CObj(3), DBNull.Value)})
        Next
        srResult.RowCount = srResult.Rows.Count
        Return srResult
    End Function

    Private Shared Function SqlDbTypeOf(strType As String) As Integer
        Select Case strType
            Case "bigint" : Return 0
            Case "binary" : Return 1
            Case "bit" : Return 2
            Case "char" : Return 3
            Case "datetime" : Return 4
            Case "decimal", "numeric" : Return 5
            Case "float" : Return 6
            Case "int" : Return 8
            Case "money" : Return 9
            Case "nchar" : Return 10
            Case "ntext" : Return 11
            Case "nvarchar" : Return 12
            Case "real" : Return 13
            Case "uniqueidentifier" : Return 14
            Case "smalldatetime" : Return 15
            Case "smallint" : Return 16
            Case "smallmoney" : Return 17
            Case "text" : Return 18
            Case "tinyint" : Return 20
            Case "varbinary" : Return 21
            Case "varchar" : Return 22
            Case "date" : Return 31
            Case "datetime2" : Return 33
            ' Any type not listed, such as xml, time or image, is reported as VarChar, and names
            ' are matched only in lower case.
            Case Else : Return 22
        End Select
    End Function

    ''' <summary>
    ''' Begin, commit and roll back of SqlConnection.BeginTransaction; any isolation level is
    ''' accepted.
    ''' </summary>
    Private Sub TransactionRequest(abytPayload As Byte())
        Dim prReader As New PayloadReader(abytPayload, SkipHeaders(abytPayload))
        Dim intRequest As Integer = prReader.UInt16()
        Log("transaction request " & intRequest)
        Dim twReply As New TokenWriter()
        Dim exError As Exception = Nothing
        Try
            ' Only the request type is read, so a savepoint name in a rollback and the flag that
            ' begins a new transaction after a commit or rollback are ignored; a savepoint
            ' request, as SqlTransaction.Save sends, falls to the error below, though SQL Server
            ' supports all of these.
            Select Case intRequest
                Case 5
                    m_catalog.BeginTransaction()
                    m_lngTransaction += 1
                    twReply.EnvChange(8, TokenWriter.BVarByte(BitConverter.GetBytes(m_lngTransaction)), TokenWriter.BVarByte(New Byte() {}))
                Case 7
                    m_catalog.Commit()
                    twReply.EnvChange(9, TokenWriter.BVarByte(New Byte() {}), TokenWriter.BVarByte(BitConverter.GetBytes(m_lngTransaction)))
                Case 8
                    m_catalog.Rollback()
                    twReply.EnvChange(10, TokenWriter.BVarByte(New Byte() {}), TokenWriter.BVarByte(BitConverter.GetBytes(m_lngTransaction)))
                Case Else
                    Throw New NotSupportedException("Transaction request " & intRequest & " is not supported.")
            End Select
        Catch ex As Exception
            exError = ex
        End Try
        FinishReply(twReply, exError, &HFD)
        Send(twReply)
    End Sub

#End Region

#Region " Bulk copy "

    Private Class BulkTarget
        Public Table As String
        Public Columns As List(Of String)
    End Class

    ''' <summary>
    ''' The statements SqlBulkCopy sends before its rows: the column list of the table, and
    ''' "insert bulk", which names the table the next bulk-load packet fills.
    ''' </summary>
    Private Function BulkStatement(strSql As String, lstResults As List(Of StatementResult)) As Boolean
        Dim lstTokens = Tokenize(strSql).Where(Function(t) t.Kind <> TokenKind.Space).ToList()
        If lstTokens.Count > 2 AndAlso lstTokens(0).IsWord("insert") AndAlso lstTokens(1).IsWord("bulk") Then
            Dim intOpen As Integer = lstTokens.FindIndex(Function(t) t.IsSymbol("("))
            Dim lstColumns As New List(Of String)
            Dim intDepth As Integer = 0
            For k As Integer = intOpen To lstTokens.Count - 1
                If lstTokens(k).IsSymbol("(") Then intDepth += 1
                If lstTokens(k).IsSymbol(")") Then intDepth -= 1
                If intDepth = 0 Then Exit For
                If intDepth = 1 AndAlso lstTokens(k).Name IsNot Nothing AndAlso (lstTokens(k - 1).IsSymbol("(") OrElse lstTokens(k - 1).IsSymbol(",")) Then lstColumns.Add(lstTokens(k).Name)
            Next
            m_bulkTarget = New BulkTarget With {.Table = Catalog.ProcedureName(lstTokens.GetRange(2, intOpen - 2)), .Columns = lstColumns}
            lstResults.Add(New StatementResult())
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' A bulk-load message: COLMETADATA, then ROW tokens, then DONE; the rows go into the table
    ''' named by the last "insert bulk".
    ''' </summary>
    Private Sub BulkLoad(abytPayload As Byte())
        Dim twReply As New TokenWriter()
        Dim exError As Exception = Nothing
        Dim lngRows As Long = 0
        Try
            Dim prReader As New PayloadReader(abytPayload, 0)
            If prReader.Byte() <> &H81 Then Throw New InvalidDataException("Bulk load without column metadata.")
            Dim intCount As Integer = prReader.UInt16()
            Dim lstTypes As New List(Of TypeInfo)
            Dim lstNames As New List(Of String)
            For i As Integer = 0 To intCount - 1
                prReader.Int32()
                prReader.UInt16()
                lstTypes.Add(prReader.ReadTypeInfo())
                lstNames.Add(prReader.Unicode(prReader.Byte()))
            Next
            Dim strSql As String = "INSERT INTO [" & m_bulkTarget.Table & "] (" & String.Join(", ", lstNames.Select(Function(n) "[" & n & "]")) & ") VALUES (" &
                                   String.Join(", ", lstNames.Select(Function(n, i) "@p" & i)) & ")"
            While prReader.Position < abytPayload.Length
                Dim bytToken As Byte = prReader.Byte()
                If bytToken <> &HD1 Then Exit While
                Dim dicParams As New Dictionary(Of String, Object)
                For i As Integer = 0 To intCount - 1
                    dicParams("@p" & i) = prReader.ReadValue(lstTypes(i))
                Next
                ' Each row becomes its own parameterised INSERT; any WITH options given after
                ' insert bulk, such as KEEP_NULLS or CHECK_CONSTRAINTS, are never read.
                m_catalog.Execute(strSql, dicParams, New List(Of StatementResult))
                lngRows += 1
            End While
            Log("bulk load: " & lngRows & " rows into " & m_bulkTarget.Table)
        Catch ex As Exception
            exError = ex
        End Try
        If exError Is Nothing Then twReply.Done(&HFD, DoneMore Or DoneCount, 0, lngRows)
        FinishReply(twReply, exError, &HFD)
        Send(twReply)
    End Sub

#End Region

End Class

''' <summary>
''' The type of a value as TDS describes it (TYPE_INFO).
''' </summary>
Public Class TypeInfo
    Public Token As Byte
    Public Length As Integer
    Public Scale As Integer
End Class

''' <summary>
''' Reads the values of RPC parameters and bulk-load rows.
''' </summary>
Public Class PayloadReader
    Private ReadOnly m_abytData As Byte()
    Public Position As Integer

    Public Sub New(abytData As Byte(), intStart As Integer)
        m_abytData = abytData
        Position = intStart
    End Sub

    Public Function [Byte]() As Byte
        Position += 1
        Return m_abytData(Position - 1)
    End Function

    Public Function UInt16() As Integer
        Position += 2
        Return BitConverter.ToUInt16(m_abytData, Position - 2)
    End Function

    Public Function Int32() As Integer
        Position += 4
        Return BitConverter.ToInt32(m_abytData, Position - 4)
    End Function

    Public Function Bytes(intCount As Integer) As Byte()
        Dim abyt(intCount - 1) As Byte
        Buffer.BlockCopy(m_abytData, Position, abyt, 0, intCount)
        Position += intCount
        Return abyt
    End Function

    Public Function Unicode(intChars As Integer) As String
        Dim str As String = Encoding.Unicode.GetString(m_abytData, Position, intChars * 2)
        Position += intChars * 2
        Return str
    End Function

    Public Function TypedValue() As Object
        Return ReadValue(ReadTypeInfo())
    End Function

    Public Function ReadTypeInfo() As TypeInfo
        Dim tiType As New TypeInfo With {.Token = [Byte]()}
        Select Case tiType.Token
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                tiType.Length = [Byte]()
            Case &H6A, &H6C
                tiType.Length = [Byte]()
                [Byte]()
                tiType.Scale = [Byte]()
            Case &H2A, &H29, &H2B
                tiType.Scale = [Byte]()
            Case &HA7, &HAF, &HE7, &HEF
                tiType.Length = UInt16()
                Bytes(5)
            Case &HA5, &HAD
                tiType.Length = UInt16()
            Case &H30, &H32 : tiType.Length = 1
            Case &H34 : tiType.Length = 2
            Case &H38, &H3B, &H7A, &H3A : tiType.Length = 4
            Case &H7F, &H3E, &H3C, &H3D : tiType.Length = 8
            Case &H28
            Case Else
                Throw New NotSupportedException("TDS type 0x" & tiType.Token.ToString("X2") & " is not supported.")
        End Select
        Return tiType
    End Function

    ''' <summary>
    ''' A value as SQLite takes it: whole numbers and flags as Long, other numbers as Double,
    ''' date-times in the stored text form, GUIDs as text.
    ''' </summary>
    Public Function ReadValue(tiType As TypeInfo) As Object
        Dim intLength As Integer
        Select Case tiType.Token
            Case &H30, &H32, &H34, &H38, &H3B, &H7A, &H3A, &H7F, &H3E, &H3C, &H3D
                intLength = tiType.Length
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD
                Dim abytValue As Byte()
                If tiType.Length = &HFFFF Then
                    abytValue = ReadPlp()
                Else
                    intLength = UInt16()
                    abytValue = If(intLength = &HFFFF, Nothing, Bytes(intLength))
                End If
                If abytValue Is Nothing Then Return DBNull.Value
                Select Case tiType.Token
                    Case &HE7, &HEF : Return Encoding.Unicode.GetString(abytValue)
                    ' Single-byte text is read as Latin-1 whatever code page the five collation
                    ' bytes skipped in ReadTypeInfo name, unlike SQL Server, which decodes by the
                    ' collation's code page.
                    Case &HA7, &HAF : Return Encoding.Latin1.GetString(abytValue)
                    Case Else : Return abytValue
                End Select
            Case Else
                intLength = [Byte]()
        End Select
        If intLength = 0 Then Return DBNull.Value
        Dim abyt As Byte() = Bytes(intLength)
        Select Case tiType.Token
            Case &H26, &H30, &H34, &H38, &H7F
                Select Case intLength
                    Case 1 : Return CLng(abyt(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(abyt, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(abyt, 0))
                    Case Else : Return BitConverter.ToInt64(abyt, 0)
                End Select
            Case &H68, &H32
                Return If(abyt(0) <> 0, 1L, 0L)
            Case &H6A, &H6C
                Dim abytMagnitude(intLength - 1) As Byte
                Buffer.BlockCopy(abyt, 1, abytMagnitude, 0, intLength - 1)
                ' Decimal, numeric and money values come back as Double, so digits beyond its
                ' precision are lost, where SQL Server keeps them exact.
                Dim decValue As Decimal = CDec(New BigInteger(abytMagnitude)) / CDec(BigInteger.Pow(10, tiType.Scale))
                Return CDbl(If(abyt(0) = 0, -decValue, decValue))
            Case &H6E, &H3C, &H7A
                If intLength = 4 Then Return BitConverter.ToInt32(abyt, 0) / 10000.0
                Return ((CLng(BitConverter.ToInt32(abyt, 0)) << 32) Or BitConverter.ToUInt32(abyt, 4)) / 10000.0
            Case &H6D, &H3B, &H3E
                Return If(intLength = 4, CDbl(BitConverter.ToSingle(abyt, 0)), BitConverter.ToDouble(abyt, 0))
            Case &H6F, &H3D, &H3A
                Dim dtmValue As Date
                If intLength = 4 Then
                    dtmValue = New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(abyt, 0)).AddMinutes(BitConverter.ToUInt16(abyt, 2))
                Else
                    dtmValue = New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(abyt, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(abyt, 4) * 10 / 3.0))
                End If
                Return dtmValue.ToString(DateFormat, CultureInfo.InvariantCulture)
            Case &H2A, &H28, &H2B
                ' For datetimeoffset the two offset bytes are not read and the time is the UTC
                ' time TDS sends, so the offset is lost; datetime2 and datetimeoffset also lose
                ' everything below a millisecond in the stored form.
                Dim intTimeLength As Integer = intLength - 3 - If(tiType.Token = &H2B, 2, 0)
                Dim lngTime As Long = 0
                For k As Integer = intTimeLength - 1 To 0 Step -1
                    lngTime = (lngTime << 8) Or abyt(k)
                Next
                Dim intDays As Integer = abyt(intTimeLength) Or (CInt(abyt(intTimeLength + 1)) << 8) Or (CInt(abyt(intTimeLength + 2)) << 16)
                Dim dtmValue As Date = New Date(1, 1, 1).AddDays(intDays).AddTicks(lngTime * CLng(Math.Pow(10, 7 - tiType.Scale)))
                Return dtmValue.ToString(DateFormat, CultureInfo.InvariantCulture)
            Case &H24
                Return New Guid(abyt).ToString()
        End Select
        ' Time values, which ReadTypeInfo accepts but no case here handles, end in
        ' NotSupportedException, as text, image, xml and sql_variant already do in ReadTypeInfo;
        ' SQL Server takes all of them.
        Throw New NotSupportedException("TDS type 0x" & tiType.Token.ToString("X2") & " is not supported.")
    End Function

    Private Function ReadPlp() As Byte()
        Dim lngTotal As ULong = BitConverter.ToUInt64(m_abytData, Position)
        Position += 8
        If lngTotal = ULong.MaxValue Then Return Nothing
        Dim msValue As New MemoryStream()
        Do
            Dim intChunk As Integer = Int32()
            If intChunk = 0 Then Exit Do
            msValue.Write(m_abytData, Position, intChunk)
            Position += intChunk
        Loop
        Return msValue.ToArray()
    End Function
End Class
