' Exposes SOAP web methods that read carcass kill records and write delivery, goods-in, goods-out
' and store-order records to SQL Server. Each method first records the call with LogAccess and
' then runs its SQL through ReturnSQLDatabaseTableDataset, SqlHelper or a direct SqlConnection.
' Exceptions are caught, logged with LogException and not passed to the SOAP caller. The caller
' then gets whatever the result held at that point: its initial value, or the type default
' (Nothing, 0 or False). The carcass readers all look up the KILL table by kill number. The insert
' methods return the new identity value, and InsertNewOrder writes an order header and all its
' detail rows inside one transaction.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports Valtatia.Logging
Imports System.Data.SqlClient
Imports System.Math
Imports SerialNET
Imports Microsoft.ApplicationBlocks.Data

Partial Public Class PCSWebServices
    Inherits System.Web.Services.WebService

#Region "MSA Data"

    ''' <summary>
    ''' Builds one comma-separated line of the fifteen MSA grading values from the KILL row for this
    ''' kill number. A missing row gives a fixed message instead.
    ''' </summary>
    <WebMethod(Description:="Get Carcass MSA Data")>
    Public Function GetCarcassMSAData(ByVal lngKillNumber As Long) As String
        LogAccess("GetCarcassMSAData")
        Try
            Dim dsMSA As New DataSet
            Dim strMSADataOutput As String = ""

            ' The kill number is a Long, so it is concatenated as plain digits.
            dsMSA = ReturnSQLDatabaseTableDataset("SELECT * FROM [KILL] WHERE (fldKillNumber = " & lngKillNumber & ")")

            ' Only the first matching row is used; any further rows with the same kill number are
            ' ignored.
            If dsMSA.Tables(0).Rows.Count > 0 Then
                ' CStr throws on a DBNull column, so a null in any of the first thirteen fields
                ' makes the method log the exception and return Nothing. Only the last two fields
                ' are passed through ConvertNullToEmptyString first.
                strMSADataOutput = strMSADataOutput & CStr(dsMSA.Tables(0).Rows(0).Item("fldMSADNABarcode")) & ","
                strMSADataOutput = strMSADataOutput & CStr(dsMSA.Tables(0).Rows(0).Item("fldMSALoinTemp")) & ","
                strMSADataOutput = strMSADataOutput & CStr(dsMSA.Tables(0).Rows(0).Item("fldMSAOSS")) & ","
                strMSADataOutput = strMSADataOutput & CStr(dsMSA.Tables(0).Rows(0).Item("fldMSAEMA")) & ","
                strMSADataOutput = strMSADataOutput & CStr(dsMSA.Tables(0).Rows(0).Item("fldMSAHumpHeight")) & ","
                strMSADataOutput = strMSADataOutput & CStr(dsMSA.Tables(0).Rows(0).Item("fldMSAMeatColour")) & ","
                strMSADataOutput = strMSADataOutput & CStr(dsMSA.Tables(0).Rows(0).Item("fldMSAFatColour")) & ","
                strMSADataOutput = strMSADataOutput & CStr(dsMSA.Tables(0).Rows(0).Item("fldMSAPHU")) & ","
                strMSADataOutput = strMSADataOutput & CStr(dsMSA.Tables(0).Rows(0).Item("fldMSAAUSMB")) & ","
                strMSADataOutput = strMSADataOutput & CStr(dsMSA.Tables(0).Rows(0).Item("fldMSAMB")) & ","
                strMSADataOutput = strMSADataOutput & CStr(dsMSA.Tables(0).Rows(0).Item("fldMSARibFat")) & ","
                strMSADataOutput = strMSADataOutput & CStr(dsMSA.Tables(0).Rows(0).Item("fldMSARib")) & ","
                strMSADataOutput = strMSADataOutput & CStr(dsMSA.Tables(0).Rows(0).Item("fldMSAGradeCode")) & ","
                strMSADataOutput = strMSADataOutput & CStr(ConvertNullToEmptyString(dsMSA.Tables(0).Rows(0).Item("fldMSAHidePullerDamage"))) & ","
                ' Every value, including the last, is followed by a comma, so the string ends in a
                ' comma and splitting it on commas yields sixteen pieces, the last one empty.
                strMSADataOutput = strMSADataOutput & CStr(ConvertNullToEmptyString(dsMSA.Tables(0).Rows(0).Item("fldMSAFailMisc"))) & ","
            Else
                ' Callers tell the no-row case apart from data only by this literal text.
                strMSADataOutput = "No Lot MSA Data !!!"
            End If

            Return strMSADataOutput
        Catch ex As Exception
            LogException(ex, "GetCarcassMSAData")
        End Try
    End Function

    <WebMethod(Description:="Check Carcass Exists")>
    Public Function CheckCarcassExists(ByVal lngKillNumber As Long) As Boolean
        LogAccess("CheckCarcassExists")
        Try
            Dim dsMSA As New DataSet
            ' Starting at False means a caught exception reports the carcass as missing, the same
            ' as a real miss.
            CheckCarcassExists = False

            dsMSA = ReturnSQLDatabaseTableDataset("SELECT * FROM [KILL] WHERE (fldKillNumber = " & lngKillNumber & ")")

            If dsMSA.Tables(0).Rows.Count > 0 Then
                CheckCarcassExists = True
            Else
                CheckCarcassExists = False
            End If

        Catch ex As Exception
            LogException(ex, "CheckCarcassExists")
        End Try
    End Function

    <WebMethod(Description:="Get Carcass Weight")> _
    Public Function GetCarcassWeight(ByVal lngKillNumber As Long, ByVal strSide As String) As Single
        LogAccess("GetCarcassWeight")
        Try
            Dim dsKill As New DataSet
            GetCarcassWeight = 0.0F

            dsKill = ReturnSQLDatabaseTableDataset("SELECT * FROM [KILL] WHERE (fldKillNumber = " & lngKillNumber & ")")

            If dsKill.Tables(0).Rows.Count > 0 Then
                ' UCase makes the side match case-insensitively, so "right" and "Right" both
                ' select the right side. Any text other than empty, RIGHT or LEFT matches no case
                ' and the result stays 0.
                Select Case UCase(strSide)
                    Case ""
                        'Return the killers weight
                        GetCarcassWeight = dsKill.Tables(0).Rows(0).Item("fldKillWeight")
                    Case "RIGHT"
                        'Return the right side weight
                        GetCarcassWeight = dsKill.Tables(0).Rows(0).Item("fldKillRightSideWeight")
                    Case "LEFT"
                        'Return the left side weight
                        GetCarcassWeight = dsKill.Tables(0).Rows(0).Item("fldKillLeftSideWeight")
                End Select
            Else
                GetCarcassWeight = 0.0F
            End If
        Catch ex As Exception
            LogException(ex, "GetCarcassWeight")
        End Try
    End Function

    <WebMethod(Description:="Get Count of Graded Carcasses")> _
    Public Function GetGradedCount(ByVal lngKillnumber As Long) As String
        LogAccess("GetGradedCount")
        Try
            ' Starting at "0" means an exception or an empty result both return "0".
            GetGradedCount = "0"
            Dim dsGradedCount As DataSet
            Dim dtmBoningDate As Date

            'Get the date that this killnumber was killed
            dtmBoningDate = GetKillDate(lngKillnumber)

            'Return the count of carcasses processed on that day
            dsGradedCount = ReturnSQLDatabaseTableDataset("SELECT COUNT(fldKillNumber) AS GradeCount FROM dbo.[KILL] WHERE (fldKillDate BETWEEN CONVERT(DATETIME, '" & Format(dtmBoningDate, "yyyy-MM-dd") & " 00:00:00', 102) AND CONVERT(DATETIME, '" & Format(dtmBoningDate, "yyyy-MM-dd") & " 23:59:59', 102)) AND (fldMSABoningGroup <> '0')")

            ' The query counted KILL rows whose kill date lies between 00:00:00 and 23:59:59 of
            ' the same calendar day as this kill number and whose fldMSABoningGroup is not '0'.
            ' COUNT always yields exactly one row, so this check normally passes.
            If dsGradedCount.Tables(0).Rows.Count > 0 Then
                ' The count arrives as an integer and is converted to the String result
                ' implicitly.
                GetGradedCount = dsGradedCount.Tables(0).Rows(0).Item(0)
            End If
        Catch ex As Exception
            LogException(ex, "GetGradedCount")
        End Try
    End Function

#End Region

#Region "Order Retrieval"

    <WebMethod(Description:="Upload Order Picked Based on Order Numner.")> _
    Public Function UploadOrderPicked(ByVal lngOrderNumber As Long, ByVal dsOrderData As DataSet) As Boolean
        LogAccess("UploadOrderPicked")
        Try
            UploadOrderPicked = False

            UploadOrderPicked = True

        Catch ex As Exception
            LogException(ex, "UploadOrderPicked")
        End Try
    End Function

#End Region

#Region "Goods In and Out"

    <WebMethod(Description:="Search Customer by String")> _
    Public Function SearchCustomerByString(ByVal strSearch As String) As String
        LogAccess("SearchCustomerByString")
        Try
            Dim dsCustomers As New DataSet

            ' Doubling each single quote keeps an apostrophe in the search text inside the SQL
            ' literal. The % and _ characters still act as LIKE wildcards, and an empty search
            ' becomes LIKE '%%', which matches every customer.
            dsCustomers = ReturnSQLDatabaseTableDataset("SELECT fldCustomerName, fldCustomerID FROM CUSTOMER WHERE (fldCustomerName LIKE '%" & Replace(strSearch, "'", "''") & "%') ORDER BY fldCustomerName")

            If dsCustomers.Tables(0).Rows.Count > 0 Then
                ' When no customer matches, execution falls out of the If and the function returns
                ' Nothing.
                Return ConvertTableToCSVString(dsCustomers)
            End If
        Catch ex As Exception
            LogException(ex, "SearchCustomerByString")
        End Try
    End Function

    <WebMethod(Description:="Insert New Delivery")> _
    Public Function InsertNewDelivery(ByVal strTruckRego As String, ByVal intOperatorCode As Integer, ByVal lngCustomerID As Long, ByVal strNote As String) As Long
        LogAccess("InsertNewDelivery")
        Try
            Dim dsMaxID As DataSet
            Dim strSQL As String
            InsertNewDelivery = 0

            ' The numeric values are concatenated into the SQL, while the text values go in as
            ' parameters. The despatch time is the web server clock, formatted to the second.
            strSQL = "INSERT INTO DELIVERY (fldDeliveryTruckRegNo, fldOperatorCode, fldCustomerID, fldDeliveryNote, fldDeliveryDespatchDate) VALUES(@TruckRego," & intOperatorCode & "," & lngCustomerID & ",@Note,CONVERT(DATETIME, '" & Format(Date.Now, "yyyy-MM-dd HH:mm:ss") & "', 102)); SELECT SCOPE_IDENTITY() AS MaxID"
            ' If(x, "") sends an empty string instead of a null parameter when the caller passes
            ' Nothing.
            dsMaxID = SqlHelper.ExecuteDataset(My.Settings.ConnectionString, CommandType.Text, strSQL, New SqlParameter("@TruckRego", If(strTruckRego, "")), New SqlParameter("@Note", If(strNote, "")))

            ' SCOPE_IDENTITY gives the ID this batch inserted, not another caller's; the DBNull
            ' test keeps the result at 0 rather than throwing.
            If dsMaxID.Tables(0).Rows.Count > 0 And IsDBNull(dsMaxID.Tables(0).Rows(0).Item(0)) = False Then
                ' SCOPE_IDENTITY returns a decimal, and CLng turns it into the Long result.
                ' Because And evaluates both sides, an empty table makes Rows(0) throw, so the
                ' catch leaves the result at 0.
                InsertNewDelivery = CLng(dsMaxID.Tables(0).Rows(0).Item(0))
            End If
        Catch ex As Exception
            LogException(ex, "InsertNewDelivery")
        End Try
    End Function

    <WebMethod(Description:="Insert New Goods Receieved")> _
    Public Function InsertNewGoodsReceived(ByVal strOrderNo As String, ByVal strSupplier As String, ByVal strNote As String, ByVal intOperatorCode As Integer) As Long
        LogAccess("InsertNewGoodsReceived")
        Try
            Dim dsMaxID As DataSet
            Dim strSQL As String
            InsertNewGoodsReceived = 0

            ' The receipt time comes from the server clock and the operator code is concatenated.
            ' Note, supplier and order number are bound as parameters, with Nothing sent as an
            ' empty string.
            strSQL = "INSERT INTO GoodsReceived (fldGoodsReceivedDate, fldOperatorCode, fldGoodsReceivedNote, fldGoodsReceivedSupplierName, fldGoodsReceivedOrderNo) VALUES(CONVERT(DATETIME, '" & Format(Date.Now, "yyyy-MM-dd HH:mm:ss") & "', 102)," & intOperatorCode & ",@Note,@Supplier,@OrderNo); SELECT SCOPE_IDENTITY() AS MaxID"
            dsMaxID = SqlHelper.ExecuteDataset(My.Settings.ConnectionString, CommandType.Text, strSQL, New SqlParameter("@Note", If(strNote, "")), New SqlParameter("@Supplier", If(strSupplier, "")), New SqlParameter("@OrderNo", If(strOrderNo, "")))

            ' 0 means an exception was logged.
            If dsMaxID.Tables(0).Rows.Count > 0 And IsDBNull(dsMaxID.Tables(0).Rows(0).Item(0)) = False Then
                InsertNewGoodsReceived = CLng(dsMaxID.Tables(0).Rows(0).Item(0))
            End If
        Catch ex As Exception
            LogException(ex, "InsertNewGoodsReceived")
        End Try
    End Function

    <WebMethod(Description:="Insert New Goods Despatched")> _
    Public Function InsertNewGoodsDespatched(ByVal strOrderNo As String, ByVal strCustomer As String, ByVal strNote As String, ByVal intOperatorCode As Integer) As Long
        LogAccess("InsertNewGoodsDespatched")
        Try
            Dim dsMaxID As DataSet
            Dim strSQL As String
            InsertNewGoodsDespatched = 0

            ' Same pattern as the goods-received insert, but writing the customer name into the
            ' GoodsDespatched table.
            strSQL = "INSERT INTO GoodsDespatched (fldGoodsDespatchedDate, fldOperatorCode, fldGoodsDespatchedNote, fldGoodsDespatchedCustomerName, fldGoodsDespatchedOrderNo) VALUES(CONVERT(DATETIME, '" & Format(Date.Now, "yyyy-MM-dd HH:mm:ss") & "', 102)," & intOperatorCode & ",@Note,@Customer,@OrderNo); SELECT SCOPE_IDENTITY() AS MaxID"
            dsMaxID = SqlHelper.ExecuteDataset(My.Settings.ConnectionString, CommandType.Text, strSQL, New SqlParameter("@Note", If(strNote, "")), New SqlParameter("@Customer", If(strCustomer, "")), New SqlParameter("@OrderNo", If(strOrderNo, "")))

            ' 0 means an exception was logged.
            If dsMaxID.Tables(0).Rows.Count > 0 And IsDBNull(dsMaxID.Tables(0).Rows(0).Item(0)) = False Then
                InsertNewGoodsDespatched = CLng(dsMaxID.Tables(0).Rows(0).Item(0))
            End If
        Catch ex As Exception
            LogException(ex, "InsertNewGoodsDespatched")
        End Try
    End Function

    ''' <summary>
    ''' Turns the rows of dsOrder's first table into a store order. Each row's EAN is mapped to a
    ''' ProductID and its QTY becomes the quantity. The Orders header and one OrdersDetails row per
    ''' input row go in under a single transaction. Returns True only after commit; any failure
    ''' rolls back, is logged and returns False.
    ''' </summary>
    <WebMethod(Description:="Insert New Order")> _
    Public Function InsertNewOrder(ByVal dsOrder As DataSet, ByVal lngCompanyID As Long) As Boolean
        LogAccess("InsertNewOrder")
        Try
            Dim strSql As String
            ' lookup maps ProductID to its weight-based flag, priceLookup maps ProductID to cost,
            ' and barcodeLookup maps EAN barcode to ProductID.
            Dim lookup As New Dictionary(Of Integer, Boolean)
            Dim barcodeLookup As New Dictionary(Of Long, Long)
            Dim priceLookup As New Dictionary(Of Long, Decimal)
            ' This method uses ConnectionStringSMS, not the ConnectionString used by the other
            ' methods.
            Using sqlConn As New SqlConnection(My.Settings.ConnectionStringSMS)
                sqlConn.Open()
                'Get the Product Lookups needed for the distribution of the data
                strSql = "SELECT [ProductID], [ProductWeightBased], [ProductCost] FROM [Product]"
                Using sqlCmd As New SqlCommand(strSql, sqlConn)
                    Using sqlReader As SqlDataReader = sqlCmd.ExecuteReader()
                        Do While sqlReader.Read()
                            ' Products with a null cost are left out of both lookup and
                            ' priceLookup. An order line for such a product therefore fails the
                            ' ProductID check below, even when its EAN is known.
                            If Not sqlReader.IsDBNull(2) Then
                                If lookup.ContainsKey(sqlReader.Item(0)) Then
                                    lookup.Item(sqlReader.Item(0)) = sqlReader.Item(1)
                                    priceLookup.Item(sqlReader.Item(0)) = sqlReader.Item(2)
                                Else
                                    lookup.Add(sqlReader.Item(0), sqlReader.Item(1))
                                    priceLookup.Add(sqlReader.Item(0), sqlReader.Item(2))
                                End If
                            End If
                        Loop
                        ' Each reader is closed before the next command runs on the same
                        ' connection, since one connection can normally hold only one open reader.
                        sqlReader.Close()
                    End Using
                End Using
                strSql = "SELECT [ProductEANBarcode], [ProductID] FROM [Product]"
                Using sqlCmd As New SqlCommand(strSql, sqlConn)
                    Using sqlReader As SqlDataReader = sqlCmd.ExecuteReader()
                        Do While sqlReader.Read()
                            ' When several products share an EAN, the last row read wins, so that
                            ' EAN maps to whichever ProductID the reader returns last.
                            ' A product without an EAN is not listed.
                            If Not sqlReader.IsDBNull(0) Then
                                If barcodeLookup.ContainsKey(sqlReader.Item(0)) Then
                                    barcodeLookup.Item(sqlReader.Item(0)) = sqlReader.Item(1)
                                Else
                                    barcodeLookup.Add(sqlReader.Item(0), sqlReader.Item(1))
                                End If
                            End If
                        Loop
                        sqlReader.Close()
                    End Using
                End Using
                'End Lookups

                'Start the creation of the order
                Dim dtmOrderDate As Date = Date.Now
                ' Int32.Parse throws if the setting is not a number. This happens before the
                ' transaction starts, so nothing is written and the method returns False.
                Dim OrderEmployee As Integer = Int32.Parse(ConfigTable.GetValue("DefaultRemoteOrderEmployeeID"))
                Dim pricingMethod As String = ConfigTable.GetValue("WebServiceOrderInsertPricingMethod", "REPRICE")
                ' The margin percentage defaults to 15 and is only used by the GP pricing method.
                Dim pricingPercentage As Integer = Int32.Parse(ConfigTable.GetValue("WebServiceOrderInsertPricingPercentage", "15"))
                Dim orderItemType As String = ConfigTable.GetValue("WebServiceOrderItemType", "EACH")
                ' Everything from the header insert to the last detail row runs in this
                ' ReadCommitted transaction.
                Using sqlTrans As SqlTransaction = sqlConn.BeginTransaction(IsolationLevel.ReadCommitted)
                    Try
                        'Insert a new order
                        strSql = "INSERT INTO Orders ([EmployeeID], [CompanyID], [OrderedDate], [OrderCheckoutDate], [OrderNo], [OrderInstructions], [OrderNote], [OrderPackaged], [OrderPickup], [OrderHalfPackaged], [OrderDelivery], [OrderExported], [OrderReady], [OrderInactive])
VALUES(@EmployeeID, @CompanyID, @OrderedDate, @OrderCheckoutDate, @OrderNo, @OrderInstructions, 'Store Order', 0, 0, 0, 0, 0, 0, 0); SELECT SCOPE_IDENTITY();"
                        Dim newOrderID As Long
                        Using sqlCmd As New SqlCommand(strSql, sqlConn, sqlTrans)
                            sqlCmd.Parameters.Add("@EmployeeID", SqlDbType.Int).Value = OrderEmployee
                            sqlCmd.Parameters.Add("@CompanyID", SqlDbType.Int).Value = lngCompanyID
                            ' The ordered date is set to noon of today and the checkout date to
                            ' midnight of today.
                            sqlCmd.Parameters.Add("@OrderedDate", SqlDbType.DateTime2).Value = dtmOrderDate.Date + New TimeSpan(12, 0, 0)
                            sqlCmd.Parameters.Add("@OrderCheckoutDate", SqlDbType.DateTime2).Value = dtmOrderDate.Date
                            ' The order number has minute precision, so two orders created in the
                            ' same minute get the same OrderNo.
                            sqlCmd.Parameters.Add("@OrderNo", SqlDbType.VarChar).Value = dtmOrderDate.ToString("yyMMddHHmm")
                            ' GP marks the order as a remote shop order. REPRICE and any unknown
                            ' method mark it "[Reprice Order]", and their detail lines are written
                            ' with a unit price of 0.
                            Select Case pricingMethod.ToUpper
                                Case "GP"
                                    sqlCmd.Parameters.Add("@OrderInstructions", SqlDbType.VarChar).Value = "REMOTE SHOP ORDER"
                                Case "REPRICE"
                                    sqlCmd.Parameters.Add("@OrderInstructions", SqlDbType.VarChar).Value = "[Reprice Order]"
                                Case Else
                                    sqlCmd.Parameters.Add("@OrderInstructions", SqlDbType.VarChar).Value = "[Reprice Order]"
                            End Select
                            ' ExecuteScalar returns the SCOPE_IDENTITY decimal, which is converted
                            ' to Long at run time under Option Strict Off.
                            newOrderID = sqlCmd.ExecuteScalar()
                        End Using

                        'Loop through the orderdetails and insert them
                        strSql = "INSERT INTO OrdersDetails ([OrderID], [ProductID], [OrderItemType], [ItemUnitPrice], [ItemQuantity], [OrderItemWeight],
[OrderItemQuantity], [ProductPick], [PriceChangeReason], [OrderItemWeightBased], [InPickingList], [OrderItemNote])
VALUES(@OrderID, @ProductID, @OrderItemType, @ItemUnitPrice, @ItemQuantity, 0, 0, 0, '', @OrderItemWeightBased, 1, '')"
                        ' The detail command and its parameters are built once; only the parameter
                        ' values change for each input row.
                        Using sqlCmd As New SqlCommand(strSql, sqlConn, sqlTrans)
                            Dim curQty As Decimal
                            Dim curBarcode As Long
                            Dim curWeightBased As Boolean
                            Dim curPrice As Decimal
                            Dim curCost As Decimal
                            sqlCmd.Parameters.Add("@OrderID", SqlDbType.Int).Value = newOrderID
                            sqlCmd.Parameters.Add("@ProductID", SqlDbType.Int)
                            sqlCmd.Parameters.Add("@OrderItemType", SqlDbType.VarChar).Value = orderItemType
                            sqlCmd.Parameters.Add("@ItemUnitPrice", SqlDbType.Decimal)
                            sqlCmd.Parameters.Add("@ItemQuantity", SqlDbType.Decimal)
                            sqlCmd.Parameters.Add("@OrderItemWeightBased", SqlDbType.Bit)
                            ' Every row needs EAN and QTY columns. A missing column throws, which
                            ' rolls back the whole order.
                            For Each r As DataRow In dsOrder.Tables(0).Rows
                                curQty = r.Item("QTY")
                                ' curBarcode receives the ProductID found for the EAN, not the
                                ' barcode itself. An unknown EAN throws and aborts the entire
                                ' order, not just that line.
                                If barcodeLookup.ContainsKey(r.Item("EAN")) Then
                                    curBarcode = barcodeLookup.Item(r.Item("EAN"))
                                Else
                                    Throw New Exception("Product barcode """ & r.Item("EAN") & """ not found.")
                                End If
                                If lookup.ContainsKey(curBarcode) Then
                                    curWeightBased = lookup.Item(curBarcode)
                                Else
                                    Throw New Exception("Product ID " & curBarcode & " not found.")
                                End If
                                Select Case pricingMethod.ToUpper
                                    Case "GP"
                                        curCost = priceLookup.Item(curBarcode)
                                        ' The price is set so the margin on the selling price
                                        ' equals the percentage. For example, a cost of 8.50 at 15
                                        ' gives 8.50 / (1 - 0.15) = 8.50 / 0.85 = 10.00. A
                                        ' percentage of 100 divides by zero and rolls the order
                                        ' back.
                                        curPrice = curCost / (1D - (CDec(pricingPercentage) / 100D))
                                    Case "REPRICE"
                                        ' Reprice orders carry a zero unit price.
                                        curPrice = 0
                                    Case Else
                                        curPrice = 0
                                End Select
                                sqlCmd.Parameters.Item("@ProductID").Value = curBarcode
                                sqlCmd.Parameters.Item("@ItemUnitPrice").Value = curPrice
                                sqlCmd.Parameters.Item("@ItemQuantity").Value = curQty
                                sqlCmd.Parameters.Item("@OrderItemWeightBased").Value = curWeightBased
                                ' Each input row becomes exactly one OrdersDetails row, in table
                                ' order.
                                sqlCmd.ExecuteNonQuery()
                            Next
                        End Using
                        ' Commit happens only after every detail row has been inserted.
                        sqlTrans.Commit()
                    Catch ex As Exception
                        ' Rollback discards the header and every detail row. Throw then passes the
                        ' original exception to the outer handler, which logs it and returns
                        ' False.
                        sqlTrans.Rollback()
                        Throw
                    End Try
                End Using
                sqlConn.Close()
            End Using
            ' True is returned only when the transaction committed and the connection closed
            ' without error.
            Return True
        Catch ex As Exception
            LogException(ex, "InsertNewOrder")
            ' False covers every failure: bad settings, lookup errors, unknown barcodes and
            ' database errors.
            Return False
        End Try
    End Function

#End Region

End Class
