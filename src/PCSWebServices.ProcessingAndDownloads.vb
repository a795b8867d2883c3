Imports System.Web.Services
Imports System.ComponentModel
Imports System.Web
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.Sql
Imports Microsoft.ApplicationBlocks.Data
Imports System.Threading.Thread

Imports SerialNET
Imports System.Printing
Imports System.Data
Imports System.Drawing.Printing
Imports System.IO
Imports Newtonsoft.Json
Imports System.Net.Http.Formatting

Partial Public Class PCSWebServices
    Inherits System.Web.Services.WebService

#Region "Boning Room"
    
    ''' <summary>
    ''' Returns the stored procedure's scalar result converted to Long. Any failure is logged, and
    ''' the function then returns 0 because the Catch gives no value.
    ''' </summary>
    Public Function InsertBoningRoomTransaction(strProductCode As String, lngProductEAN As Long, strGradeCode As String, blnFresh As Boolean, strPackageCode As String, dteDateTime As DateTime, intOffset As Integer, dteExpiryDate As DateTime, intPieces As Integer, sngWeight As Single, blnExport As Boolean, blnCarton As Boolean, intOperator As Integer) As Long
        Try
            Dim cn As SqlConnection = New SqlConnection(My.Settings.ConnectionString)
           
            Dim ProductCode As New SqlParameter("@strProductCode", SqlDbType.VarChar, 15)
            ProductCode.Value = strProductCode

            Dim ProductEAN As New SqlParameter("@lngProductEAN", SqlDbType.BigInt)
            ProductEAN.Value = lngProductEAN

            Dim GradeCode As New SqlParameter("@strGradeCode", SqlDbType.VarChar, 20)
            GradeCode.Value = strGradeCode

            Dim Fresh As New SqlParameter("@blnFresh", SqlDbType.Bit)
            ' Each Boolean is mapped to 1 or 0 for its bit parameter, and Export and the carton
            ' flag follow the same pattern.
            Fresh.Value = IIf(blnFresh = True, 1, 0)

            Dim PackageCode As New SqlParameter("@strPackageCode", SqlDbType.VarChar, 20)
            PackageCode.Value = strPackageCode

            Dim dteDT As New SqlParameter("@dteDateTime", SqlDbType.DateTime)
            dteDT.Value = dteDateTime

            Dim Offset As New SqlParameter("@intOffset", SqlDbType.VarChar, 15)
            Offset.Value = intOffset

            Dim BestBeforeDate As New SqlParameter("@dteExpiryDate", SqlDbType.DateTime)
            BestBeforeDate.Value = dteExpiryDate

            Dim Pieces As New SqlParameter("@intPieces", SqlDbType.Int)
            Pieces.Value = intPieces

            Dim Weight As New SqlParameter("@sngWeight", SqlDbType.Money)
            Weight.Value = sngWeight

            Dim Export As New SqlParameter("@blnExport", SqlDbType.Bit)
            Export.Value = IIf(blnExport = True, 1, 0)

            Dim [Operator] As New SqlParameter("@intOperator", SqlDbType.Int)
            [Operator].Value = intOperator

            ' The @blnCarton value is held in a variable named UseBrand and passed as the last
            ' argument.
            Dim UseBrand As New SqlParameter("@blnCarton", SqlDbType.Bit)
            UseBrand.Value = IIf(blnCarton = True, 1, 0)

            ' With a connection and a procedure name, SqlHelper takes each argument's Value and
            ' assigns it to the procedure's parameters by position. The names and types declared
            ' above are not used for matching, so this order must follow the procedure's declared
            ' order. For example, the carton flag goes after the operator here even though it
            ' comes before it in the signature.
            Dim RC = SqlHelper.ExecuteScalar(cn, "InsertBoningRoomTransaction", ProductCode, ProductEAN, GradeCode, Fresh, PackageCode, dteDT, Offset, BestBeforeDate, Pieces, Weight, Export, [Operator], UseBrand)
            cn.Close()
            Return RC
        Catch ex As Exception
            LogException(ex, "InsertBoningRoomTransaction")
        End Try
    End Function

    ''' <summary>
    ''' Returns the best-before offset for a product, freshness and package combination. The result
    ''' is 0 when either code is empty, when no row matches, or when a null reference occurs. Other
    ''' errors, such as a null offset that cannot become an Integer, are logged and also yield 0.
    ''' </summary>
    Public Function CheckBBD(strProductCode As String, blnFresh As Boolean, strPackage As String) As Integer
        LogAccess("CheckBBD")
        Try
            If strProductCode = "" Or strPackage = "" Then Return 0
            Dim SQLString As String
            ' The two queries differ only in the fldProductFresh value. Single quotes in the codes
            ' are doubled so each value stays inside its string literal.
            If blnFresh = True Then
                SQLString = "SELECT fldProductCode, fldProductFresh, fldPackageCode, fldProductBestBeforeOffset FROM dbo.PRODUCTEXPIRY WHERE (fldProductCode = '" & Replace(strProductCode, "'", "''") & "') AND (fldProductFresh = 1) AND (fldPackageCode = '" & Replace(strPackage, "'", "''") & "')"
            Else
                SQLString = "SELECT fldProductCode, fldProductFresh, fldPackageCode, fldProductBestBeforeOffset FROM dbo.PRODUCTEXPIRY WHERE (fldProductCode = '" & Replace(strProductCode, "'", "''") & "') AND (fldProductFresh = 0) AND (fldPackageCode = '" & Replace(strPackage, "'", "''") & "')"
            End If
            Dim dsCheck As DataSet = ReturnSQLDatabaseTableDataset(SQLString)
            If dsCheck.Tables(0).Rows.Count > 0 Then
                ' Item(3) is fldProductBestBeforeOffset, the fourth selected column. When several
                ' rows match, only the first counts.
                CheckBBD = dsCheck.Tables(0).Rows(0).Item(3)
            Else
                CheckBBD = 0
            End If
            dsCheck.Dispose()
        Catch ex As NullReferenceException
            'do nothing
        Catch ex As Exception
            LogException(ex, "CheckBBD")
        End Try
    End Function

#End Region

#Region "Processing Web Services"

    <WebMethod(Description:="Process Goods Received Transactions")>
    Public Sub ProcessGoodsReceived()
        LogAccess("ProcessGoodsReceived")
        Try
            ' Passes the current moment as both the start and the end of the range.
            ProcessGoodsReceivedDateRange(Now(), Now())
        Catch ex As Exception
            LogException(ex, "ProcessGoodsReceived")
        End Try

    End Sub

    <WebMethod(Description:="Process Goods Despatched Transactions")>
    Public Sub ProcessGoodsDespatched()
        LogAccess("ProcessGoodsDespatched")
        Try
            ProcessGoodsDespatchedDateRange(Now(), Now())
        Catch ex As Exception
            LogException(ex, "ProcessGoodsDespatched")
        End Try

    End Sub

    <WebMethod(Description:="Process Sub Operation Transactions")>
    Public Sub ProcessSubOperation()
        LogAccess("ProcessSubOperation")
        Try
            ' The window runs from three days before now to three days after. DateAdd returns a
            ' Date, which is turned into a string in the current culture's format before it is
            ' passed on.
            Dim dteStartDate As String = DateAdd(DateInterval.Day, -3, Now)
            Dim dteFinishDate As String = DateAdd(DateInterval.Day, +3, Now)
            ProcessSubOperationDateRange(dteStartDate, dteFinishDate)
        Catch ex As Exception
            LogException(ex, "ProcessSubOperation")
        End Try
    End Sub

#End Region

#Region "SMS Client"

    <WebMethod(Description:="Print Customer Order Labels")> _
    Public Sub SMSPrintCustomerOrderDetails(lngOrderID As Long, intQTYPrint As Integer)
        LogAccess("SMSPrintCustomerOrderDetails")
        Try

            ' The label format path comes from the LabelCustomer config key, with a fixed install
            ' path used when the key is missing or empty.
            Dim LabelPos As String = GetConfigKeyValue("LabelCustomer")
            If String.IsNullOrEmpty(LabelPos) Then LabelPos = "c:\program files\valtatia pty ltd\plant control system\LabelCustomer.btw"
            ' This runs first. Because SaveCustomerLabelData rethrows, a failure to read the order
            ' or write the file jumps to the Catch before the print command is built.
            SaveCustomerLabelData(lngOrderID, intQTYPrint)
            ' Chr(34) wraps the path in double quotes so spaces in it stay within one argument,
            ' and /P follows it.
            SendCommandsToBartender("/F=" & Chr(34) & LabelPos & Chr(34) & " /P")

        Catch ex As Exception
            LogException(ex, "SMSPrintCustomerOrderDetails")
        End Try
    End Sub

    ''' <summary>
    ''' Writes a two-line comma-separated file: a heading line and one data line holding the order's
    ''' company, address, contact, instructions, quantity and order ID.
    ''' </summary>
    Public Sub SaveCustomerLabelData(lngOrderID As Long, intQTYPrint As Long)
        LogAccess("SaveCustomerLabelData")
        Try

            ' Orders is inner-joined to company, state, suburb and contact. A company with several
            ' contacts produces several rows, and only the first is used below. An order with no
            ' contact, state or suburb row produces none.
            Dim strSQL As String = "SELECT dbo.Company.CompanyID, dbo.Company.CompanyName, dbo.Company.CompanyAddress, dbo.State.StateName, dbo.Suburb.SuburbName, dbo.Suburb.SuburbPostcode, dbo.CompanyContact.CompanyContactFirstName, " & _
                                  "dbo.CompanyContact.CompanyContactLastName, dbo.Orders.OrderInstructions, dbo.Orders.OrderID FROM dbo.Orders INNER JOIN dbo.Company ON dbo.Orders.CompanyID = dbo.Company.CompanyID INNER JOIN dbo.State ON dbo.Company.StateID = dbo.State.StateID INNER JOIN " & _
                                  "dbo.Suburb ON dbo.Company.SuburbID = dbo.Suburb.SuburbID INNER JOIN dbo.CompanyContact ON dbo.Company.CompanyID = dbo.CompanyContact.CompanyID WHERE (dbo.Orders.OrderID = " & lngOrderID & ")"
            Dim ds As DataSet = ReturnSQLDatabaseTableDatasetSMS(strSQL)

            ' When no row comes back, Rows(0) throws. A null CompanyName, CompanyAddress or
            ' OrderInstructions throws when it is converted to String. Either way the error is
            ' logged and rethrown.
            Dim strCompany As String = ds.Tables(0).Rows(0)("CompanyName")
            Dim strAddress1 As String = ds.Tables(0).Rows(0)("CompanyAddress")
            Dim strAddress2 As String = ds.Tables(0).Rows(0)("SuburbName") & " " & ds.Tables(0).Rows(0)("StateName") & " " & ds.Tables(0).Rows(0)("SuburbPostcode")
            Dim strContact As String = ds.Tables(0).Rows(0)("CompanyContactFirstName") & " " & ds.Tables(0).Rows(0)("CompanyContactLastName")
            Dim strInstructions As String = ds.Tables(0).Rows(0)("OrderInstructions")

            If Not File.Exists("c:\program files\valtatia pty ltd\plant control system\LabelCustomer.txt") Then
                File.Delete("c:\program files\valtatia pty ltd\plant control system\LabelCustomer.txt")
            End If

            ' File.CreateText replaces any existing file, so the file holds only the order written
            ' last.
            Dim s As StreamWriter = File.CreateText("c:\program files\valtatia pty ltd\plant control system\LabelCustomer.txt")
            Dim strRowHeadings As String = """Company"",""Address1"",""Address2"",""Contact"",""Note"",""QTY"",""OrderID""" & vbNewLine
            ' Every value is wrapped in double quotes and separated by a comma and a space, and
            ' the line ends with a trailing comma. For example, a quantity of 2 for order 42 ends
            ' the line with "2", "42",.
            Dim strRowData As String = """" & strCompany & """, """ & strAddress1 & """, """ & strAddress2 & """, """ & strContact & """, """ & strInstructions & """, """ & intQTYPrint & """, """ & lngOrderID.ToString() & """, " & vbNewLine
            strRowHeadings &= strRowData
            s.Write(strRowHeadings)
            s.Flush()
            s.Close()

        Catch ex As Exception
            LogException(ex, "SaveCustomerLabelData")
            ' No labels are printed from an earlier order's data.
            Throw
        End Try
    End Sub

#End Region

#Region "Camera RFID"


    <WebMethod(Description:="Check RFID Exceptions - Display Action And Instructions")> _
    Public Function CheckNLISExceptions(strRFID As String) As DataSet
        LogAccess("CheckNLISExceptions")
        Try
            Dim strNLISStatusCode As String = Nothing
            Dim strNLISErrorCode As String = Nothing
            ' Only the first exception row for the RFID is used. With none, both codes stay
            ' Nothing and the testing lookup below still runs.
            Dim dsNLISExceptions As DataSet = ReturnSQLDatabaseTableDataset("SELECT fldNLISExceptionStatusCode, fldNLISExceptionProgramCode FROM NLISExceptions WHERE fldNLISExceptionRFID='" & Replace(strRFID, "'", "''") & "'")
            If dsNLISExceptions.Tables(0).Rows.Count > 0 Then
                strNLISStatusCode = dsNLISExceptions.Tables(0).Rows(0).Item(0)
                strNLISErrorCode = dsNLISExceptions.Tables(0).Rows(0).Item(1)
            End If
            ' The same variable is reused to hold the action and instructions for the status code
            ' and program pair. Any failure is logged and the caller gets Nothing.
            dsNLISExceptions = ReturnSQLDatabaseTableDataset("SELECT fldNLISTestingAction, fldNLISTestingInstructions FROM NLISTesting WHERE fldNLISTestingstatusCode='" & Replace(strNLISStatusCode, "'", "''") & "' AND fldNLISTestingProgram='" & Replace(strNLISErrorCode, "'", "''") & "'")
            Return dsNLISExceptions
        Catch ex As Exception
            LogException(ex, "CheckNLISExceptions")
        End Try
    End Function

#End Region

#Region "Live Chart"

    <WebMethod(Description:="Update Product Level and count based on Product Code.")> _
    Public Function UpdateProductLevelCount(strProductCode As String, sngWeight As Single, sngCount As Single)
        ' Adds sngWeight and sngCount to the product's stored running totals, so negative
        ' arguments reduce them. The function declares no return type and returns Nothing.
        LogAccess("UpdateProductLevelCount")
        Try
            Dim strSQL As String = "UPDATE PRODUCT SET fldProductLevelWeight = fldProductLevelWeight + " & sngWeight & ", fldProductLevel = fldProductLevel + " & sngCount & " WHERE (fldProductCode = '" & Replace(strProductCode, "'", "''") & "')"
            SqlHelper.ExecuteNonQuery(My.Settings.ConnectionString, CommandType.Text, strSQL)
        Catch ex As Exception
            LogException(ex, "UpdateProductLevelCount")
        End Try
    End Function

    <WebMethod(Description:="Get Product data based on Product Code.")> _
    Public Function GetProductDate(strProductCode As String) As DataSet
        LogAccess("GetProductDate")
        Try
            ' Returns every column of the PRODUCT rows matching the code, or Nothing after a
            ' logged failure.
            Return ReturnSQLDatabaseTableDataset("SELECT * FROM PRODUCT WHERE (fldProductCode = '" & Replace(strProductCode, "'", "''") & "')")
        Catch ex As Exception
            LogException(ex, "GetProductDate")
        End Try
    End Function

#End Region

#Region "Download Agent"

    ' =======================================================================
    ' WEBSERVICE EXTRACT DOWNLOAD TABELS AND RETURN DATASET
    ' =======================================================================

    <WebMethod(Description:="Extract Download Tables and Return Dataset")> _
    Public Function DownloadTablesLotInformation(dt As DateTime) As DataSet
        ' Builds one data set in a fixed order. The full reference tables come first, then the LOT
        ' rows for dt, then three distinct-ID tables, then the KILL, PROCESSOR and PRODUCER rows
        ' linked through those IDs. The ID tables must be filled before the filter loops below
        ' read them.
        LogAccess("DownloadTablesLotInformation")
        Try

            Dim ds As New DataSet
            Dim query As String

            query = "SELECT * FROM [OPERATOR]"
            AddTableToDataset(My.Settings.ConnectionString, query, ds, "OPERATOR")

            query = "SELECT * FROM [GRADE]"
            AddTableToDataset(My.Settings.ConnectionString, query, ds, "GRADE")

            query = "SELECT * FROM [SPECIE]"
            AddTableToDataset(My.Settings.ConnectionString, query, ds, "SPECIE")

            query = "SELECT * FROM [AGENT]"
            AddTableToDataset(My.Settings.ConnectionString, query, ds, "AGENT")

            query = "SELECT * FROM [GRADEFED]"
            AddTableToDataset(My.Settings.ConnectionString, query, ds, "GRADEFED")

            query = "SELECT * FROM [HIDECOMPANY]"
            AddTableToDataset(My.Settings.ConnectionString, query, ds, "HIDECOMPANY")

            query = "SELECT * FROM [PRICING]"
            AddTableToDataset(My.Settings.ConnectionString, query, ds, "PRICING")

            ' LOT
            query = "SELECT * FROM [LOT] WHERE [fldDate]=CONVERT(DATETIME, '" & Format(dt, "yyyy-MM-dd hh:mm:ss tt") & "', 102)"
            ' dt is formatted with a 12-hour clock and an AM/PM marker and compared for equality,
            ' so only lots whose fldDate equals that value to the second are returned.
            AddTableToDataset(My.Settings.ConnectionString, query, ds, "LOT")

            ' LOTID
            query = "SELECT DISTINCT [fldLotID] FROM [LOT] WHERE [fldDate]=CONVERT(DATETIME, '" & Format(dt, "yyyy-MM-dd hh:mm:ss tt") & "', 102)"
            ' The LotID, ProcessorID and ProducerID tables are used to build the filters below and
            ' are also returned to the caller.
            AddTableToDataset(My.Settings.ConnectionString, query, ds, "LotID")

            ' PROCESSORID
            query = "SELECT DISTINCT [fldProcessorID] FROM [LOT] WHERE [fldDate]=CONVERT(DATETIME, '" & Format(dt, "yyyy-MM-dd hh:mm:ss tt") & "', 102)"
            AddTableToDataset(My.Settings.ConnectionString, query, ds, "ProcessorID")

            ' PRODUCERID
            query = "SELECT DISTINCT [fldProducerID] FROM [LOT] WHERE [fldDate]=CONVERT(DATETIME, '" & Format(dt, "yyyy-MM-dd hh:mm:ss tt") & "', 102)"
            AddTableToDataset(My.Settings.ConnectionString, query, ds, "ProducerID")

            Dim strLotWhere As String = ""
            ' Each non-null ID appends one term plus " OR ". For example, lots 5 and 7 give
            ' "fldLotID=5 OR fldLotID=7 OR ".
            For Each row As DataRow In ds.Tables("LotID").Rows
                If Not row("fldLotID") Is System.DBNull.Value Then
                    strLotWhere = strLotWhere & "fldLotID=" & row("fldLotID") & " OR "
                End If
            Next row

            If strLotWhere = "" Then
                ' With no lot IDs the filter falls back to fldLotID=0, so the KILL statement still
                ' has a valid WHERE clause.
                strLotWhere = "fldLotID=0 "
            Else
                ' Cutting the last three characters removes the trailing "OR ", so "fldLotID=5 OR
                ' fldLotID=7 OR " becomes "fldLotID=5 OR fldLotID=7 ", with a harmless trailing
                ' space.
                strLotWhere = strLotWhere.Substring(0, strLotWhere.Length - 3)
            End If

            query = "SELECT * FROM [KILL] WHERE " & strLotWhere
            AddTableToDataset(My.Settings.ConnectionString, query, ds, "KILL")

            Dim strProcessorWhere As String = ""
            ' Processor IDs go through the same build, fallback and trim steps as the lot IDs.
            For Each row As DataRow In ds.Tables("ProcessorID").Rows
                If Not row("fldProcessorID") Is System.DBNull.Value Then
                    strProcessorWhere = strProcessorWhere & "fldProcessorID=" & row("fldProcessorID") & " OR "
                End If
            Next row

            If strProcessorWhere = "" Then
                strProcessorWhere = "fldProcessorID=0 "
            Else
                strProcessorWhere = strProcessorWhere.Substring(0, strProcessorWhere.Length - 3)
            End If

            query = "SELECT * FROM [PROCESSOR] WHERE " & strProcessorWhere
            AddTableToDataset(My.Settings.ConnectionString, query, ds, "PROCESSOR")

            Dim strProducerWhere As String = ""
            ' Producer IDs follow the same pattern, which ends the chain of lookups driven by the
            ' LOT rows for dt.
            For Each row As DataRow In ds.Tables("ProducerID").Rows
                If Not row("fldProducerID") Is System.DBNull.Value Then
                    strProducerWhere = strProducerWhere & "fldProducerID=" & row("fldProducerID") & " OR "
                End If
            Next row

            If strProducerWhere = "" Then
                strProducerWhere = "fldProducerID=0 "
            Else
                strProducerWhere = strProducerWhere.Substring(0, strProducerWhere.Length - 3)
            End If

            query = "SELECT * FROM [PRODUCER] WHERE " & strProducerWhere
            AddTableToDataset(My.Settings.ConnectionString, query, ds, "PRODUCER")

            ' Every table is returned together. Because AddTableToDataset rethrows, a failure in
            ' any query is logged here as well, and the caller then receives Nothing instead of a
            ' partial set.
            Return ds

        Catch ex As Exception
            LogException(ex, "DownloadTablesLotInformation")
        End Try

    End Function

    ''' <summary>
    ''' Fills ds with the query result under the name strTable, adding a new table for each distinct
    ''' name used above. The adapter opens and closes the connection itself because it is handed a
    ''' closed one.
    ''' </summary>
    Sub AddTableToDataset(ByVal strConnectionString As String, ByVal strQuery As String, ByRef ds As DataSet, ByVal strTable As String)

        Dim conn As SqlConnection = Nothing
        Try
            conn = New SqlConnection(strConnectionString)

            Dim adpt As New SqlDataAdapter(strQuery, conn)
            adpt.Fill(ds, strTable)
        Catch ex As Exception
            LogException(ex, "AddTableToDataset")
            ' The download agent gets no data set rather than one that lacks this table.
            Throw
        Finally
            conn.Close()
        End Try

    End Sub

#End Region


End Class
