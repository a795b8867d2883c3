Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlTypes
Imports System.Text.RegularExpressions
Imports Valtatia.Logging

Partial Public Class PCSWebServices
    Inherits System.Web.Services.WebService

#Region " Web Methods "

    ''' <summary>
    ''' Takes order lines from dtOrder and writes one Orders header plus one OrdersDetails row per
    ''' line, all inside a single transaction on the SMS connection. Product lookups are loaded into
    ''' dictionaries first, so each line can be resolved without extra queries. The result carries
    ''' Success, PONumber, OrderedDate, DeliverDate and OrderID. Any failure, before or during the
    ''' transaction, is logged and turned into a fresh OrderInsertDetails with Success False instead
    ''' of an error sent to the caller.
    ''' </summary>
    <WebMethod(Description:="Inserts a new order into system, specifying the delivery date.")> Public Function InsertNewOrderWithDate(ByVal dtOrder As DataTable, ByVal lngCustomerID As Long, ByVal dtDeliveryDate As Date) As OrderInsertDetails
        LogAccess("InsertNewOrderWithDate")
        Try
            ' pseudo-negative-return structure
            Dim oiResult As New OrderInsertDetails

            Dim strSQL As String
            Dim blRow As DataRow
            ' Maps ProductID to its weight-based flag. Only products with a non-null ProductCost
            ' are added, so a product with no cost later fails the "Product ID not found" check
            ' even when it exists.
            Dim dctValidProducts As New Dictionary(Of Integer, Boolean)
            ' Maps a PLU code to a ProductID. The row cell value is converted to the String key on
            ' lookup.
            Dim dctPLUs As New Dictionary(Of String, Long)
            ' Maps an EAN barcode, held as a Long, to a ProductID. Products without a barcode are
            ' absent, so they cannot be ordered by EAN.
            Dim dctEANs As New Dictionary(Of Long, Long)
            ' Cost per ProductID, read only by GP pricing. It holds exactly the same keys as
            ' dctValidProducts.
            Dim dctProductCosts As New Dictionary(Of Long, Decimal)

            Dim dtOrderInitiated As Date

            Dim strPricingMethod As String
            Dim intGPPercentage As Integer
            Dim intDefaultEmployeeID As Integer
            ' Stays -1 until the header insert returns the new identity.
            Dim lngOrderID As Long = -1
            Dim decQTY As Decimal
            Dim lngProdID As Long
            Dim boolWeightBased As Boolean
            Dim decUnitPrice As Decimal
            Dim strItemType As String

            Using sqlBSMS As New SqlConnection(My.Settings.ConnectionStringSMS)
                sqlBSMS.Open()

                ' pull valid products, along with weight-based and cost data
                strSQL = "SELECT [ProductID], [ProductWeightBased], [ProductCost] FROM [Product]"
                Using sqlcmdBSMS As New SqlCommand(strSQL, sqlBSMS)
                    Using drdBSMS As SqlDataReader = sqlcmdBSMS.ExecuteReader
                        While drdBSMS.Read()
                            ' A row whose cost column is NULL is skipped completely. If a
                            ' ProductID is read more than once, the last row read overwrites the
                            ' earlier values.
                            If drdBSMS.IsDBNull(2) = False Then
                                If dctValidProducts.ContainsKey(drdBSMS(0)) = True Then
                                    dctValidProducts(drdBSMS(0)) = drdBSMS(1)
                                    dctProductCosts(drdBSMS(0)) = drdBSMS(2)
                                Else
                                    dctValidProducts.Add(drdBSMS(0), drdBSMS(1))
                                    dctProductCosts.Add(drdBSMS(0), drdBSMS(2))
                                End If
                            End If
                        End While
                        drdBSMS.Close()
                    End Using
                End Using
                ' pull PLU codes
                strSQL = "SELECT [ProductEANBarcode], [ProductPLUCode], [ProductID] FROM [Product]"
                Using sqlcmdBSMS As New SqlCommand(strSQL, sqlBSMS)
                    Using drdBSMS As SqlDataReader = sqlcmdBSMS.ExecuteReader
                        While drdBSMS.Read()
                            ' A product without an EAN or a PLU is not listed under it.
                            If drdBSMS.IsDBNull(0) = False Then
                                ' When two products share a barcode, the one read last owns it.
                                ' The same holds for PLU codes below.
                                If dctEANs.ContainsKey(drdBSMS(0)) = True Then
                                    dctEANs(drdBSMS(0)) = drdBSMS(2)
                                Else
                                    dctEANs.Add(drdBSMS(0), drdBSMS(2))
                                End If
                            End If
                            If drdBSMS.IsDBNull(1) = False Then
                                If dctPLUs.ContainsKey(drdBSMS(1)) = True Then
                                    dctPLUs(drdBSMS(1)) = drdBSMS(2)
                                Else
                                    dctPLUs.Add(drdBSMS(1), drdBSMS(2))
                                End If
                            End If
                        End While
                        drdBSMS.Close()
                    End Using
                End Using

                'default values
                dtOrderInitiated = DateTime.Now
                ' Integer.Parse throws if the setting is not an integer. This happens before the
                ' transaction starts, so the outer handler logs it and returns Success False.
                intDefaultEmployeeID = Integer.Parse(ConfigTable.GetValue("DefaultRemoteOrderEmployeeID"))
                ' "REPRICE", "15" and "EACH" are passed as defaults for the pricing method, the GP
                ' percentage and the item type.
                strPricingMethod = ConfigTable.GetValue("WebServiceOrderInsertPricingMethod", "REPRICE")
                intGPPercentage = Integer.Parse(ConfigTable.GetValue("WebServiceOrderInsertPricingPercentage", "15"))
                strItemType = ConfigTable.GetValue("WebServiceOrderItemType", "EACH")

                ' ReadCommitted transaction: the header and every detail row commit together, or
                ' none of them do.
                Using sqlTrans As SqlTransaction = sqlBSMS.BeginTransaction(IsolationLevel.ReadCommitted)
                    Try
                        'create order entry information
                        oiResult.Success = True
                        ' Ten digits from the current time down to the minute, so orders placed in
                        ' the same minute get the same PO number.
                        oiResult.PONumber = dtOrderInitiated.ToString("yyMMddHHmm")
                        ' The current time of day is dropped and the ordered date is stored at
                        ' noon of today.
                        oiResult.OrderedDate = dtOrderInitiated.Date + New TimeSpan(12, 0, 0)
                        oiResult.DeliverDate = dtDeliveryDate.Date

                        ' insert Main Order Info
                        strSQL = "INSERT INTO Orders ([EmployeeID], [CompanyID], [OrderedDate], [OrderCheckoutDate], [OrderNo], [OrderInstructions], [OrderNote], [OrderPackaged], [OrderPickup], [OrderHalfPackaged], [OrderDelivery], [OrderExported], [OrderReady], [OrderInactive])" & vbNewLine & _
                                 "VALUES(@EmployeeID, @CompanyID, @OrderedDate, @OrderCheckoutDate, @OrderNo, @OrderInstructions, 'Store Order', 0, 0, 0, 0, 0, 0, 0); SELECT SCOPE_IDENTITY();"
                        ' The trailing SELECT SCOPE_IDENTITY() makes ExecuteScalar return the new
                        ' OrderID. OrderNote is fixed as 'Store Order' and all status flags start
                        ' at 0.
                        Using sqlCom As New SqlCommand(strSQL, sqlBSMS, sqlTrans)
                            sqlCom.Parameters.Add("@EmployeeID", SqlDbType.Int).Value = intDefaultEmployeeID
                            sqlCom.Parameters.Add("@CompanyID", SqlDbType.Int).Value = lngCustomerID
                            sqlCom.Parameters.Add("@OrderedDate", SqlDbType.DateTime2).Value = oiResult.OrderedDate
                            sqlCom.Parameters.Add("@OrderCheckoutDate", SqlDbType.DateTime2).Value = oiResult.DeliverDate
                            sqlCom.Parameters.Add("@OrderNo", SqlDbType.VarChar).Value = oiResult.PONumber
                            ' ToUpper makes the match case-insensitive. Only "GP" is labelled as a
                            ' remote shop order, and every other method, including unknown ones,
                            ' is marked for repricing.
                            Select Case strPricingMethod.ToUpper
                                Case "GP"
                                    sqlCom.Parameters.Add("@OrderInstructions", SqlDbType.VarChar).Value = "REMOTE SHOP ORDER"
                                Case "REPRICE"
                                    sqlCom.Parameters.Add("@OrderInstructions", SqlDbType.VarChar).Value = "[Reprice Order]"
                                Case Else
                                    sqlCom.Parameters.Add("@OrderInstructions", SqlDbType.VarChar).Value = "[Reprice Order]"
                            End Select
                            ' SCOPE_IDENTITY returns a numeric value, which is converted
                            ' implicitly to Long here.
                            lngOrderID = sqlCom.ExecuteScalar
                        End Using
                        oiResult.OrderID = lngOrderID

                        strSQL = "INSERT INTO OrdersDetails ([OrderID], [ProductID], [OrderItemType], [ItemUnitPrice], [ItemQuantity], [OrderItemWeight]," & vbNewLine & _
                                "[OrderItemQuantity], [ProductPick], [PriceChangeReason], [OrderItemWeightBased], [InPickingList], [OrderItemNote])" & vbNewLine & _
                                "VALUES(@OrderID, @ProductID, @OrderItemType, @ItemUnitPrice, @ItemQuantity, 0, 0, 0, '', @OrderItemWeightBased, 1, '')"
                        ' One command is reused for every line. OrderID and item type are fixed,
                        ' and the other four parameters are overwritten on each pass.
                        Using sqlCom As New SqlCommand(strSQL, sqlBSMS, sqlTrans)
                            sqlCom.Parameters.Add("@OrderID", SqlDbType.Int).Value = lngOrderID
                            sqlCom.Parameters.Add("@ProductID", SqlDbType.Int)
                            sqlCom.Parameters.Add("@OrderItemType", SqlDbType.VarChar).Value = strItemType
                            sqlCom.Parameters.Add("@ItemUnitPrice", SqlDbType.Decimal)
                            sqlCom.Parameters.Add("@ItemQuantity", SqlDbType.Decimal)
                            sqlCom.Parameters.Add("@OrderItemWeightBased", SqlDbType.Bit)
                            ' An empty table commits a header with no detail rows.
                            For Each blRow In dtOrder.Rows
                                decQTY = blRow("QTY")
                                ' The choice of identifier depends on which columns the table has,
                                ' not on each row's values. ID takes precedence over PLU, and PLU
                                ' over EAN, so a table with an ID column never uses PLU or EAN.
                                If dtOrder.Columns.Contains("ID") Then
                                    ' An ID given directly still has to pass the valid-product
                                    ' check below.
                                    lngProdID = blRow("ID")
                                ElseIf dtOrder.Columns.Contains("PLU") Then
                                    If dctPLUs.ContainsKey(blRow("PLU")) = False Then
                                        ' Throwing here, inside the transaction, rolls back the
                                        ' whole order, header included.
                                        Throw New Exception("Product PLU """ & blRow("PLU") & """ not found.")
                                    End If
                                    lngProdID = dctPLUs(blRow("PLU"))
                                ElseIf dtOrder.Columns.Contains("EAN") Then
                                    If dctEANs.ContainsKey(blRow("EAN")) = False Then
                                        Throw New Exception("Product barcode """ & blRow("EAN") & """ not found.")
                                    End If
                                    lngProdID = dctEANs(blRow("EAN"))
                                Else
                                    Throw New Exception("Order missing product identification fields.")
                                End If
                                ' Every identification route ends here, so IDs resolved through
                                ' PLU or EAN are checked against the cost-bearing product list
                                ' too.
                                If dctValidProducts.ContainsKey(lngProdID) = False Then
                                    Throw New Exception("Product ID " & lngProdID & " not found.")
                                Else
                                    boolWeightBased = dctValidProducts(lngProdID)
                                End If

                                Select Case strPricingMethod.ToUpper
                                    Case "GP"
                                        ' Sets the price so that the configured gross profit is a
                                        ' share of the selling price. For example, cost 8.50 at
                                        ' 15% gives 8.50 / (1 - 0.15) = 8.50 / 0.85 = 10.00. A
                                        ' percentage of 100 makes the divisor zero, which throws
                                        ' and rolls back the order.
                                        decUnitPrice = dctProductCosts(lngProdID) / (Decimal.One - (intGPPercentage / 100D))
                                    Case "REPRICE"
                                        ' With repricing, or with any unknown method, the unit
                                        ' price is stored as zero, which fits the "[Reprice
                                        ' Order]" instruction on the header.
                                        decUnitPrice = 0.0
                                    Case Else
                                        decUnitPrice = 0.0
                                End Select

                                sqlCom.Parameters("@ProductID").Value = lngProdID
                                sqlCom.Parameters("@ItemUnitPrice").Value = decUnitPrice
                                sqlCom.Parameters("@ItemQuantity").Value = decQTY
                                sqlCom.Parameters("@OrderItemWeightBased").Value = boolWeightBased

                                sqlCom.ExecuteNonQuery()
                            Next
                        End Using

                        sqlTrans.Commit()
                    Catch ex As Exception
                        ' After the rollback, Throw passes the error to the outer handler, which
                        ' logs it and returns a new result with Success False.
                        sqlTrans.Rollback()
                        oiResult = New OrderInsertDetails
                        oiResult.Success = False
                        Throw
                    End Try
                End Using

                sqlBSMS.Close()
            End Using
            Return oiResult
        Catch ex As Exception
            ' This handler also catches connection, lookup-query and configuration errors raised
            ' before the transaction began.
            LogException(ex, "InsertNewOrderWithDate")
            Return New OrderInsertDetails With {.Success = False}
        End Try
    End Function

    <WebMethod(Description:="Execute SQL Statement")> _
    Public Function ExecuteSQLStatement(ByVal strSQL As String) As Boolean
        LogAccess("ExecuteSQLStatement")
        Try
            ' Assigning False first means that an exception leaves the function returning False.
            ' True is set only after the statement has run without error.
            ExecuteSQLStatement = False
            ' Runs the caller's SQL text as-is against the main database.
            SqlHelper.ExecuteNonQuery(My.Settings.ConnectionString, CommandType.Text, strSQL)
            ExecuteSQLStatement = True
        Catch ex As Exception
            LogException(ex, "ExecuteSQLStatement")
        End Try
    End Function

    <WebMethod(Description:="Execute SQL Statement SMS")> _
    Public Function ExecuteSQLStatementSMS(ByVal strSQL As String) As Boolean
        LogAccess("ExecuteSQLStatementSMS")
        Try
            ExecuteSQLStatementSMS = False
            ' Same as ExecuteSQLStatement, but against the SMS database.
            SqlHelper.ExecuteNonQuery(My.Settings.ConnectionStringSMS, CommandType.Text, strSQL)
            ExecuteSQLStatementSMS = True
        Catch ex As Exception
            LogException(ex, "ExecuteSQLStatementSMS")
        End Try
    End Function

#Region " Sql Helper Web Methods "


    ''' <summary>
    ''' Selects one table from ds and hands it to DAHandler.SubmitChanges with the main connection
    ''' string and the three command names. Returns False when TableName is neither an Int32 nor a
    ''' String.
    ''' </summary>
    <WebMethod(Description:="SQL Helper Update Dataset")> _
    Public Function UpdateDataSet( _
    ByVal ConnectionName As String, _
    ByVal insertCommandName As String, _
    ByVal deleteCommandName As String, _
    ByVal updateCommandName As String, _
    ByVal ds As DataSet, _
    ByVal TableName As Object) As Boolean
        LogAccess("UpdateDataSet")
        Dim result As Boolean = False

        ' An Int32 TableName is used as the table's position in ds.Tables.
        If TypeOf TableName Is Int32 Then
            Dim tbl As DataTable = ds.Tables(CInt(TableName))
            ' The command names are passed in the order update, insert, delete, which is not the
            ' order of this method's parameters.
            result = DAHandler.SubmitChanges(tbl, My.Settings.ConnectionString, updateCommandName, insertCommandName, deleteCommandName)
        End If

        ' A String TableName looks the table up by name instead.
        If TypeOf TableName Is [String] Then
            Dim tbl As DataTable = ds.Tables(TableName)
            result = DAHandler.SubmitChanges(tbl, My.Settings.ConnectionString, updateCommandName, insertCommandName, deleteCommandName)
        End If

        Return result
    End Function

    <WebMethod(Description:="SQL Helper Get DataSet")> _
    Public Function GetDataSet( _
        ByVal ConnectionName As String, _
        ByVal selectCommandName As String, _
        ByVal selectCommandParms() As Object) As DataSet
        LogAccess("GetDataSet")
        ' Uses the SqlHelper overload that takes a procedure name and an object array. It assigns
        ' the values to the procedure's parameters in order and returns the result sets as a
        ' DataSet.
        Return SqlHelper.ExecuteDataset( _
            My.Settings.ConnectionString, selectCommandName, selectCommandParms)
    End Function

    <WebMethod(Description:="SQL Helper Get DataSet 2")> _
    Public Function GetDataSet2(ByVal strSQL As String) As DataSet
        LogAccess("GetDataSet2")
        ' Passes the raw SQL text to ReturnSQLDatabaseTableDataset and returns its DataSet
        ' unchanged.
        Return ReturnSQLDatabaseTableDataset(strSQL)
    End Function

    <WebMethod(Description:="SQL Helper Get DataSet SMS")> _
    Public Function GetDataSetSMS(ByVal strSQL As String) As DataSet
        LogAccess("GetDataSetSMS")
        ' Runs the caller's SQL text against the SMS database and returns every result set it
        ' produces.
        Return SqlHelper.ExecuteDataset(My.Settings.ConnectionStringSMS, CommandType.Text, strSQL)
    End Function

    <WebMethod(Description:="SQL Helper Execute Non Query")> _
    Public Function ExecuteNonQuery( _
        ByVal ConnectionName As String, _
        ByVal spName As String, _
        ByVal spParms() As Object) As Integer
        LogAccess("ExecuteNonQuery")
        ' Runs a stored procedure with positional parameter values and returns the affected-row
        ' count that SqlHelper reports.
        Return SqlHelper.ExecuteNonQuery( _
            My.Settings.ConnectionString, spName, spParms)
    End Function

#End Region

#End Region

#Region " Methods "


    ''' <summary>
    ''' Inserts a pallet row with state 0 and the current time, and returns its new identity. The
    ''' function returns 0 when no identity comes back or when any error is logged.
    ''' </summary>
    <WebMethod(Description:="Insert New Pallet")> _
    Public Function InsertNewPallet(ByVal strProductCode As String, ByVal sngQuantity As Single, ByVal sngWeight As Single, ByVal intOperatorCode As Integer) As Long
        LogAccess("InsertNewPallet")
        Try
            ' Set to 0 so that every path reaching the end without a Return yields 0.
            InsertNewPallet = 0
            ' The timestamp is built as text in yyyy-MM-dd HH:mm:ss form and converted with style
            ' 102. Quantity, weight and operator code are joined in as text, while the product
            ' code is sent as a parameter.
            Dim strSQL As String = "INSERT INTO PALLET (fldPalletDateTime, fldPalletProductCode, fldPalletQuantity, fldPalletWeight, fldPalletState, fldOperatorCode) VALUES(CONVERT(DATETIME, '" & Format(Date.Now, "yyyy-MM-dd HH:mm:ss") & "', 102),@ProductCode," & sngQuantity & "," & sngWeight & ",0," & intOperatorCode & "); SELECT SCOPE_IDENTITY() AS MaxPalletID"
            ' A Nothing product code is sent as an empty string rather than NULL.
            Dim dssPallets As DataSet = SqlHelper.ExecuteDataset(My.Settings.ConnectionString, CommandType.Text, strSQL, New SqlParameter("@ProductCode", If(strProductCode, String.Empty)))
            If dssPallets.Tables(0).Rows.Count > 0 And IsDBNull(dssPallets.Tables(0).Rows(0).Item(0)) = False Then
                ' The identity value is converted implicitly to the Long return type.
                Return dssPallets.Tables(0).Rows(0).Item(0)
            End If
        Catch ex As Exception
            LogException(ex, "InsertNewPallet")
        End Try
    End Function

    <WebMethod(Description:="Print Pallet Label to Network share Printer")> _
    Public Function PrintPalletLabel(ByVal lngPalletID As Long) As Boolean
        LogAccess("PrintPalletLabel")
        Try
            ' Reloads the application configuration into the shared htAppConfig field on every
            ' call, so label settings changed between calls are picked up.
            htAppConfig = GetApplicationConfigHashTable()
            ' Passes the pallet label name, copy count and query parameter name from
            ' configuration, with the pallet ID as text. The printing method's Boolean result is
            ' returned, or False if an exception is logged.
            PrintPalletLabel = BarTenderPrintLabelWithQueryPrompt(htAppConfig("DefaultPalletLabel"), htAppConfig("DefaultPalletLabelQTY"), htAppConfig("DefaultPalletLabelParameterName"), lngPalletID.ToString)
        Catch ex As Exception
            LogException(ex, "PrintPalletLabel")
        End Try
    End Function

    <WebMethod(Description:="Print Batch Label to Network share Printer")> _
    Public Function PrintBatchLabel(ByVal lngBatchID As Long) As Boolean
        LogAccess("PrintBatchLabel")
        Try
            htAppConfig = GetApplicationConfigHashTable()
            ' Works like PrintPalletLabel, but takes the batch label settings and passes the batch
            ' ID.
            PrintBatchLabel = BarTenderPrintLabelWithQueryPrompt(htAppConfig("DefaultBatchLabel"), htAppConfig("DefaultBatchLabelQTY"), htAppConfig("DefaultBatchLabelParameterName"), lngBatchID.ToString)
        Catch ex As Exception
            LogException(ex, "PrintBatchLabel")
        End Try
    End Function

    <WebMethod(Description:="Print Batch Label to Network share Printer")> _
    Public Function PrintCustomerLabel(ByVal lngCustomerID As Long) As Boolean
        LogAccess("PrintCustomerLabel")
        Try
            htAppConfig = GetApplicationConfigHashTable()
            ' Works like PrintPalletLabel, but takes the customer label settings and passes the
            ' customer ID.
            PrintCustomerLabel = BarTenderPrintLabelWithQueryPrompt(htAppConfig("DefaultCustomerLabel"), htAppConfig("DefaultCustomerLabelQTY"), htAppConfig("DefaultCustomerLabelParameterName"), lngCustomerID.ToString)
        Catch ex As Exception
            LogException(ex, "PrintCustomerLabel")
        End Try
    End Function

    ''' <summary>
    ''' Totals the transactions linked to a pallet through PalletDetails, grouped by product code:
    ''' net weight sum, row count and earliest expiry. It then writes the quantity, weight, use-by
    ''' date and product code back onto the pallet. Returns True unless an exception is logged.
    ''' </summary>
    <WebMethod(Description:="Calculate Pallet Totals for Catons")> _
     Public Function CalcPalletTotals(ByVal lngPalletID As Long) As Boolean
        LogAccess("CalcPalletTotals")
        CalcPalletTotals = False
        Try
            Dim strSQL As String
            strSQL = "SELECT dbo.[TRANSACTION].fldProductCode, SUM(dbo.[TRANSACTION].fldTransactionNetWeight) AS TotalWeight, MIN(dbo.[TRANSACTION].fldTransactionExpiryDate) AS MinExpiry, COUNT(dbo.[TRANSACTION].fldTransactionID) AS TotalCount FROM dbo.PALLET INNER JOIN dbo.PalletDetails ON dbo.PALLET.fldPalletID = dbo.PalletDetails.fldPalletID INNER JOIN dbo.[TRANSACTION] ON dbo.PalletDetails.fldTransactionID = dbo.[TRANSACTION].fldTransactionID WHERE (dbo.PALLET.fldPalletID = " & lngPalletID & ") GROUP BY dbo.[TRANSACTION].fldProductCode"
            Dim dssData As DataSet = ReturnSQLDatabaseTableDataset(strSQL)
            ' A pallet with no linked transactions returns no groups, so nothing is updated and
            ' the function still returns True.
            If dssData.Tables(0).Rows.Count > 0 AndAlso IsDBNull(dssData.Tables(0).Rows(0).Item(0)) = False Then
                If dssData.Tables(0).Rows.Count = 1 Then
                    ' With a single product, the pallet takes that group's totals and its product
                    ' code. The expiry is formatted on a 12-hour clock with an AM/PM marker.
                    strSQL = "UPDATE Pallet SET fldPalletQuantity = " & dssData.Tables(0).Rows(0).Item("TotalCount") & ", fldPalletWeight = " & dssData.Tables(0).Rows(0).Item("TotalWeight") & ", fldPalletUsedBy = CONVERT(DATETIME, '" & Format(dssData.Tables(0).Rows(0).Item("MinExpiry"), "yyyy-MM-dd hh:mm:ss tt") & "', 102)" & ", fldPalletProductCode = @ProductCode WHERE fldPalletID = " & lngPalletID
                Else
                    Dim sngTotalWeight As Single = 0
                    Dim intTotalCartons As Integer = 0
                    ' A far-future starting value, so the first group's expiry always replaces it.
                    Dim dtmMinExpiry As Date = #2200-01-01#
                    Dim dtrDataRow As DataRow
                    For Each dtrDataRow In dssData.Tables(0).Rows
                        sngTotalWeight += dtrDataRow("TotalWeight")
                        intTotalCartons += dtrDataRow("TotalCount")
                        ' Example: groups of 12 cartons at 240.5 and 8 cartons at 160 give 20
                        ' cartons and weight 400.5, and the earlier of the two expiries is kept.
                        If dtrDataRow("MinExpiry") < dtmMinExpiry Then dtmMinExpiry = dtrDataRow("MinExpiry")
                    Next
                    ' A mixed pallet is labelled with the literal 'PALLET-MIX' instead of a real
                    ' product code.
                    strSQL = "UPDATE Pallet SET fldPalletQuantity = " & intTotalCartons & ", fldPalletWeight = " & sngTotalWeight & ", fldPalletUsedBy = CONVERT(DATETIME, '" & Format(dtmMinExpiry, "yyyy-MM-dd hh:mm:ss tt") & "', 102), fldPalletProductCode = 'PALLET-MIX' WHERE fldPalletID = " & lngPalletID
                End If
                ' The @ProductCode parameter is always built from the first group. Only the
                ' single-product statement refers to it, and the mixed statement ignores it.
                SqlHelper.ExecuteNonQuery(My.Settings.ConnectionString, CommandType.Text, strSQL, New SqlParameter("@ProductCode", dssData.Tables(0).Rows(0).Item("fldProductCode")))
            End If
            CalcPalletTotals = True
        Catch ex As Exception
            LogException(ex, "CalcPalletTotals")
        End Try
    End Function

#End Region

#Region " Boning Room Controller Small Scales Boning Room Stuff "

    <WebMethod(Description:="Insert boning Transaction Small Scale Boning Room Controller")> _
    Public Function InsertBoningRoomTransactionLimited(ByVal strProductCode As String, ByVal lngProductEAN As Long, ByVal strGradeCode As String, ByVal blnFresh As Boolean, ByVal strPackageCode As String, ByVal intPieces As Integer, ByVal sngWeight As Single, ByVal blnExport As Boolean, ByVal blnCarton As Boolean, ByVal intOperator As Integer) As Long
        LogAccess("InsertBoningRoomTransactionLimited")
        Try
            Dim dtmOpDate As Date = Date.Now
            ' Gets the best-before day count for the product, freshness and package. That count is
            ' passed on, and it also sets the expiry date.
            Dim intBBD As Integer = CheckBBD(strProductCode, blnFresh, strPackageCode)
            ' The expiry keeps the current time of day. For example, 21 days added to now gives
            ' the same clock time 21 days later.
            Dim dtmExpiryDate As Date = DateAdd(DateInterval.Day, intBBD, dtmOpDate)
            ' Hands everything to InsertBoningRoomTransaction, using the same operation timestamp.
            ' If an exception is logged, the function falls through and returns the Long default
            ' of 0.
            Return InsertBoningRoomTransaction(strProductCode, lngProductEAN, strGradeCode, blnFresh, strPackageCode, dtmOpDate, intBBD, dtmExpiryDate, intPieces, sngWeight, blnExport, blnCarton, intOperator)
        Catch ex As Exception
            LogException(ex, "InsertBoningRoomTransactionLimited")
        End Try
    End Function

#End Region

End Class
