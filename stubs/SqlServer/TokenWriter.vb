' Part of the SQL Server stand-in: builds the TDS tokens of a reply (MS-TDS 2.2.7).
Imports System.Globalization
Imports System.IO
Imports System.Numerics

''' <summary>
''' Builds a TDS reply in a memory stream whose bytes ToArray returns, with integers written
''' little-endian except through UInt16BE. ColumnMetadata and Row must get the same column list so
''' that each row value is written in the type its column declared.
''' </summary>
Public Class TokenWriter
    Private ReadOnly m_msData As New MemoryStream()

    Public ReadOnly Property Length As Integer
        Get
            Return CInt(m_msData.Length)
        End Get
    End Property

    Public Function ToArray() As Byte()
        Return m_msData.ToArray()
    End Function

    Public Sub [Byte](intValue As Integer)
        m_msData.WriteByte(CByte(intValue And &HFF))
    End Sub

    Public Sub Bytes(abytData As Byte())
        m_msData.Write(abytData, 0, abytData.Length)
    End Sub

    Public Sub UInt16(intValue As Integer)
        Bytes(BitConverter.GetBytes(CUShort(intValue And &HFFFF)))
    End Sub

    Public Sub UInt16BE(intValue As Integer)
        [Byte](intValue >> 8)
        [Byte](intValue)
    End Sub

    Public Sub Int32(intValue As Integer)
        Bytes(BitConverter.GetBytes(intValue))
    End Sub

    Public Sub Int64(lngValue As Long)
        Bytes(BitConverter.GetBytes(lngValue))
    End Sub

    Public Sub BVarCharValue(strValue As String)
        [Byte](strValue.Length)
        Bytes(Encoding.Unicode.GetBytes(strValue))
    End Sub

    Public Shared Function BVarChar(strValue As String) As Byte()
        Dim twValue As New TokenWriter()
        twValue.BVarCharValue(strValue)
        Return twValue.ToArray()
    End Function

    Public Shared Function BVarByte(abytValue As Byte()) As Byte()
        Return New Byte() {CByte(abytValue.Length)}.Concat(abytValue).ToArray()
    End Function

    Public Sub EnvChange(intType As Integer, abytNew As Byte(), abytOld As Byte())
        [Byte](&HE3)
        UInt16(1 + abytNew.Length + abytOld.Length)
        [Byte](intType)
        Bytes(abytNew)
        Bytes(abytOld)
    End Sub

    Public Sub Done(intToken As Integer, intStatus As Integer, intCommand As Integer, lngRowCount As Long)
        [Byte](intToken)
        UInt16(intStatus)
        UInt16(intCommand)
        Int64(lngRowCount)
    End Sub

    Public Sub ErrorToken(strMessage As String)
        Dim twBody As New TokenWriter()
        twBody.Int32(50000)
        twBody.Byte(1)
        twBody.Byte(16)
        twBody.UInt16(strMessage.Length)
        twBody.Bytes(Encoding.Unicode.GetBytes(strMessage))
        twBody.BVarCharValue("SqlServerStandIn")
        twBody.BVarCharValue("")
        twBody.Int32(1)
        [Byte](&HAA)
        UInt16(twBody.Length)
        Bytes(twBody.ToArray())
    End Sub

    Public Sub ColumnMetadata(lstColumns As List(Of ResultColumn), abytCollation As Byte())
        [Byte](&H81)
        UInt16(lstColumns.Count)
        For Each rcColumn In lstColumns
            ' Every column goes out with user type 0 and nullable flags, where SQL Server sets
            ' them per column.
            Int32(0)
            UInt16(&H1)
            Select Case rcColumn.Kind
                Case SqlKind.Int1 : [Byte](&H26) : [Byte](1)
                Case SqlKind.Int2 : [Byte](&H26) : [Byte](2)
                Case SqlKind.Int4 : [Byte](&H26) : [Byte](4)
                Case SqlKind.Int8 : [Byte](&H26) : [Byte](8)
                Case SqlKind.Bit : [Byte](&H68) : [Byte](1)
                Case SqlKind.Decimal : [Byte](&H6A) : [Byte](17) : [Byte](38) : [Byte](rcColumn.Scale)
                Case SqlKind.Money : [Byte](&H6E) : [Byte](8)
                Case SqlKind.Float : [Byte](&H6D) : [Byte](8)
                Case SqlKind.DateTime : [Byte](&H6F) : [Byte](8)
                Case SqlKind.Guid : [Byte](&H24) : [Byte](16)
                Case Else
                    [Byte](&HE7)
                    UInt16(8000)
                    Bytes(abytCollation)
            End Select
            BVarCharValue(rcColumn.Name)
        Next
    End Sub

    Public Sub Row(lstColumns As List(Of ResultColumn), aobjValues As Object())
        [Byte](&HD1)
        For i As Integer = 0 To lstColumns.Count - 1
            Value(lstColumns(i), aobjValues(i))
        Next
    End Sub

    ''' <summary>
    ''' One value of a row in the column's type; NULL, and a text that is not a date-time in a
    ''' date-time column, go as NULL.
    ''' </summary>
    Private Sub Value(rcColumn As ResultColumn, objValue As Object)
        Dim blnNull As Boolean = objValue Is Nothing OrElse TypeOf objValue Is DBNull
        Dim dtmValue As Date
        ' Text that is not a date becomes NULL here, where SQL Server would raise a conversion
        ' error.
        If Not blnNull AndAlso rcColumn.Kind = SqlKind.DateTime AndAlso Not (TypeOf objValue Is String AndAlso TryParseDate(CStr(objValue), dtmValue)) Then blnNull = True
        If blnNull Then
            If rcColumn.Kind = SqlKind.NVarChar Then UInt16(&HFFFF) Else [Byte](0)
            Return
        End If
        Select Case rcColumn.Kind
            Case SqlKind.Int1 : [Byte](1) : [Byte](CInt(Convert.ToInt64(objValue, CultureInfo.InvariantCulture)))
            Case SqlKind.Int2 : [Byte](2) : Bytes(BitConverter.GetBytes(CShort(Convert.ToInt64(objValue, CultureInfo.InvariantCulture))))
            Case SqlKind.Int4 : [Byte](4) : Int32(CInt(Convert.ToInt64(objValue, CultureInfo.InvariantCulture)))
            Case SqlKind.Int8 : [Byte](8) : Int64(Convert.ToInt64(objValue, CultureInfo.InvariantCulture))
            Case SqlKind.Bit : [Byte](1) : [Byte](If(Convert.ToDouble(objValue, CultureInfo.InvariantCulture) <> 0, 1, 0))
            Case SqlKind.Decimal
                Dim decValue As Decimal = Math.Round(Convert.ToDecimal(objValue, CultureInfo.InvariantCulture), rcColumn.Scale, MidpointRounding.AwayFromZero)
                Dim biMagnitude As BigInteger = New BigInteger(Math.Abs(decValue) * CDec(BigInteger.Pow(10, rcColumn.Scale)))
                Dim abytMagnitude As Byte() = biMagnitude.ToByteArray()
                [Byte](17)
                [Byte](If(decValue < 0, 0, 1))
                Dim abytPadded(15) As Byte
                Buffer.BlockCopy(abytMagnitude, 0, abytPadded, 0, Math.Min(16, abytMagnitude.Length))
                Bytes(abytPadded)
            Case SqlKind.Money
                Dim lngValue As Long = CLng(Math.Round(Convert.ToDecimal(objValue, CultureInfo.InvariantCulture) * 10000D, MidpointRounding.AwayFromZero))
                [Byte](8)
                Int32(CInt(lngValue >> 32))
                Bytes(BitConverter.GetBytes(CUInt(lngValue And &HFFFFFFFFL)))
            Case SqlKind.Float : [Byte](8) : Bytes(BitConverter.GetBytes(Convert.ToDouble(objValue, CultureInfo.InvariantCulture)))
            Case SqlKind.DateTime
                Dim intDays As Integer = CInt((dtmValue.Date - New Date(1900, 1, 1)).TotalDays)
                Dim lngTicks As Long = CLng(Math.Round(dtmValue.TimeOfDay.TotalMilliseconds * 0.3))
                [Byte](8)
                Int32(intDays)
                Bytes(BitConverter.GetBytes(CUInt(lngTicks)))
            Case SqlKind.Guid
                [Byte](16)
                Bytes(Guid.Parse(CStr(objValue)).ToByteArray())
            Case Else
                ' Binary goes out as base64 nvarchar text, cut to 4000 characters, where SQL
                ' Server sends varbinary.
                Dim strValue As String = If(TypeOf objValue Is Byte(), Convert.ToBase64String(DirectCast(objValue, Byte())), Convert.ToString(objValue, CultureInfo.InvariantCulture))
                If strValue.Length > 4000 Then strValue = strValue.Substring(0, 4000)
                UInt16(strValue.Length * 2)
                Bytes(Encoding.Unicode.GetBytes(strValue))
        End Select
    End Sub
End Class
