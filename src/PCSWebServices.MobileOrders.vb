Imports System.Web.Services
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Imports System.Web

Partial Public Class PCSWebServices
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' Stores each order in table 0 of ds as a new Orders row, then copies its lines from table 1,
    ''' matching them on fldOrderID. A failed line is rethrown to the per-order handler, which
    ''' deletes that order and its lines. The loop then moves on to the next order. The function has
    ''' no declared return type, so the Boolean comes back as an Object.
    ''' </summary>
    <WebMethod(Description:="Upload New Mobile Orders")> _
    Public Function UploadNewMobileOrders(ByVal ds As System.Data.DataSet)
        'init log
        Logging.LogAccess("UploadNewMobileOrders")

        Try
            ' True when every order was stored whole.
            UploadNewMobileOrders = True
            Dim strSQL As String
            Dim orderRow As DataRow
            Dim orderDetailsRow As DataRow
            Dim lngOrderID As Long
            Dim intOrderDetailsCount As Integer
            ' Holds the order's fldOrderID as sent in ds, not the new database id; detail rows in
            ' table 1 are matched against it.
            Dim intPreviousOrderID As Integer

            For Each orderRow In ds.Tables(0).Rows
                Try
                    ' Reset before each insert so the per-order Catch can tell whether an Orders
                    ' row exists to delete. If the insert itself fails, the value stays 0 and no
                    ' delete runs.
                    lngOrderID = 0

                    ' The employee id from config is spliced in as bare text, while the note,
                    ' order number and instructions are quoted with single quotes doubled.
                    ' OrderInactive is set to 1. SELECT SCOPE_IDENTITY() in the same batch returns
                    ' the new OrderID as a one-row result.
                    strSQL = "INSERT INTO [Orders] ([EmployeeID], [OrderedDate], [OrderInstructions], [OrderPackaged], [OrderPickup], [OrderCheckoutDate], [OrderInactive], [OrderNo], [OrderHalfPackaged], [CompanyID], [OrderNote], [OrderDelivery], [OrderExported], [OrderReady], [OrderHookCount], [OrderCartonCount], [OrderAccountID], [OrderSlip], [OrderLockDateTime], [OrderLocked]) " & _
                    "VALUES(" & GetConfigKeyValue("DefaultSMSMobileSalesEmployee") & ", " & _
                    "CONVERT(DATETIME, @OrderedDate, 102), " & _
                    "'" & Replace(orderRow("fldOrderInstructions").ToString(), "'", "''") & "', " & _
                    "0, " & _
                    "0, " & _
                    "CONVERT(DATETIME, @OrderCheckoutDate, 102), " & _
                    "1, " & _
                    "'" & Replace(orderRow("fldOrderNo").ToString(), "'", "''") & "', " & _
                    "0, " & _
                    "@CompanyID, " & _
                    "'" & Replace(orderRow("fldOrderOrderNote").ToString(), "'", "''") & "', " & _
                    "0, " & _
                    "0, " & _
                    "0, " & _
                    "NULL, " & _
                    "NULL, " & _
                    "NULL, " & _
                    "0, " & _
                    "NULL, " & _
                    "NULL) " & _
                    "SELECT SCOPE_IDENTITY()"

                    ' Both dates are formatted with the time forced to 00:00:00, so any time of
                    ' day in the row is dropped before CONVERT style 102 parses them.
                    Dim dsInsert As DataSet = SqlHelper.ExecuteDataset(My.Settings.ConnectionStringSMS, CommandType.Text, strSQL, _
                        New SqlParameter("@OrderedDate", Format(orderRow("fldOrderedDate"), "yyyy-MM-dd 00:00:00")), _
                        New SqlParameter("@OrderCheckoutDate", Format(orderRow("fldOrderCheckoutDate"), "yyyy-MM-dd 00:00:00")), _
                        New SqlParameter("@CompanyID", orderRow("fldCompanyID")))
                    ' SCOPE_IDENTITY returns a numeric value, which CLng turns into the Long used
                    ' for the lines and for any rollback.
                    lngOrderID = CLng(dsInsert.Tables(0).Rows(0)(0))
                    intPreviousOrderID = orderRow("fldOrderID")
                    dsInsert.Dispose()


                    ' Line numbers restart for every order, so an order with three matching detail
                    ' rows gets OrderDetailsID 1, 2 and 3.
                    intOrderDetailsCount = 0

                    ' The whole of table 1 is scanned once per order and rows for other orders are
                    ' skipped, so the work grows as orders times detail rows.
                    For Each orderDetailsRow In ds.Tables(1).Rows
                        Try
                            ' Guards against adding lines when no order id was obtained.
                            If lngOrderID = 0 Then Exit For
                            ' Late-bound comparison of the row's Object value with the Integer id.
                            If orderDetailsRow("fldOrderID") = intPreviousOrderID Then

                                intOrderDetailsCount = intOrderDetailsCount + 1
                                ' The product id is looked up from the EAN barcode and spliced in.
                                ' Unit price is 0 and ProductPick is 1. fldProductWeightBase
                                ' becomes 1 or 0, and @Qty fills both ItemQuantity and
                                ' OrderItemQuantity.
                                strSQL = "INSERT INTO [dbo].[OrdersDetails] ([OrderID], [ProductID], [OrderItemType], [ItemUnitPrice], [ItemQuantity], [OrderItemWeight], [ProductPick], [PriceChangeReason], [OrderItemWeightBased], [InPickingList], [OrderItemNote], [OrderItemQuantity], [OrderDetailsID], [OrderItemPickInfo]) " & _
                                "VALUES(" & lngOrderID & ", " & GetProductIDByEANCodeFromSMS(orderDetailsRow("fldProductEANBarcode")) & ", " & _
                                "@ProductType, " & _
                                "0, @Qty, " & _
                                "@Weight, " & _
                                "1, " & _
                                "'', " & _
                                "" & IIf(orderDetailsRow("fldProductWeightBase"), 1, 0) & ", " & _
                                "0, " & _
                                "@OrderItemNote, " & _
                                "@Qty, " & _
                                "" & intOrderDetailsCount & ", " & _
                                "NULL)"

                                ' ExecuteDataset runs the insert, and the returned DataSet is not
                                ' used.
                                SqlHelper.ExecuteDataset(My.Settings.ConnectionStringSMS, CommandType.Text, strSQL, _
                                    New SqlParameter("@ProductType", orderDetailsRow("fldProductType").ToString()), _
                                    New SqlParameter("@OrderItemNote", orderDetailsRow("fldOrderItemNote").ToString()), _
                                    New SqlParameter("@Qty", orderDetailsRow("fldQty")), _
                                    New SqlParameter("@Weight", orderDetailsRow("fldWeight")))
                            End If
                        Catch ex As Exception
                            'log error
                            Logging.LogException(ex, "UploadNewMobileOrders")
                            ' Rethrowing sends control to the per-order handler so the half-stored
                            ' order is deleted; the exception is logged at both levels.
                            Throw
                        End Try
                    Next
                Catch ex As Exception
                    'log error
                    Logging.LogException(ex, "UploadNewMobileOrders")
                    ' An order whose lines were not all stored is removed, and the upload reports it.
                    UploadNewMobileOrders = False
                    ' Lines are deleted before the order, in one batch sharing the @OrderID
                    ' parameter. An error here escapes this Catch to the outer handler, which ends
                    ' the loop over the remaining orders.
                    If lngOrderID <> 0 Then SqlHelper.ExecuteNonQuery(My.Settings.ConnectionStringSMS, CommandType.Text, "DELETE FROM OrdersDetails WHERE OrderID = @OrderID; DELETE FROM Orders WHERE OrderID = @OrderID", New SqlParameter("@OrderID", lngOrderID))
                End Try
            Next
        Catch ex As Exception
            'log error
            Logging.LogException(ex, "UploadNewMobileOrders")
            ' Reached when the loop itself cannot start or continue, for example when ds is
            ' Nothing or has no table 0.
            UploadNewMobileOrders = False
        End Try
    End Function


    ''' <summary>
    ''' Finds the lot behind a kill number and returns True only when its fldMSAHungMethod is "TX".
    ''' A kill number with no row makes Rows(0) throw; that is logged and the result stays False.
    ''' </summary>
    Public Function CheckKillLotTenderStretch(ByVal lngKillNumber As Long) As Boolean
        Dim strSQL As String
        Dim dsLot As New System.Data.DataSet

        Try
            CheckKillLotTenderStretch = False

            strSQL = "SELECT dbo.Lot.fldMSAHungMethod FROM dbo.[KILL] INNER JOIN " & _
         "dbo.Lot ON dbo.[KILL].fldLotID = dbo.Lot.fldLotID WHERE (dbo.[KILL].fldKillNumber = " & lngKillNumber & ")"

            dsLot = ReturnSQLDatabaseTableDataset(strSQL)
            If dsLot.Tables(0).Rows(0)("fldMSAHungMethod") = "TX" Then
                CheckKillLotTenderStretch = True
            Else
                CheckKillLotTenderStretch = False
            End If
        Catch ex As Exception
            'log error
            Logging.LogException(ex, "CheckKillLotTenderStretch")
        End Try
    End Function


    ''' <summary>
    ''' Keeps one order per day for the company named in config. It finds that day's order or
    ''' creates it, then merges the rows of ds into an existing order or inserts them all into a new
    ''' one.
    ''' </summary>
    <WebMethod(Description:="Upload New Mobile Orders")> _
    Public Function UploadFixedCustomerOrder(ByVal ds As System.Data.DataSet, ByVal dteDate As Date)
        'init log
        Logging.LogAccess("UploadFixedCustomerOrder")

        Try
            Dim lngSMSOrderID As Long = 0
            Dim blnNewOrder As Boolean = False
            ' The config value is converted to Long; a non-numeric value throws into the Catch and
            ' nothing is uploaded.
            Dim lngFixedCustomerCompany As Long = GetConfigKeyValue("DefaultSMSFixedCustomerOrderCompanyID")
            Dim strOrderNote As String = GetConfigKeyValue("DefaultSMSFixedCustomerOrderNote")

            'check record
            lngSMSOrderID = CheckSMSOrderExists(lngFixedCustomerCompany, dteDate)

            ' Zero means either no order was found or the lookup failed, and both lead to a new
            ' order. If that insert also fails, the id stays 0 and the details method exits at its
            ' first row.
            If lngSMSOrderID <= 0 Then
                blnNewOrder = True
                ' The new order gets a blank order number and instructions, and the note from
                ' DefaultSMSFixedCustomerOrderNote.
                lngSMSOrderID = InsertNewSMSOrder(lngFixedCustomerCompany, dteDate, "", "", strOrderNote)
            End If

            If Not blnNewOrder Then
                UpdateFixedCustomerOrderDetails(ds, lngSMSOrderID)
            Else
                InsertFixedCustomerOrderDetails(ds, lngSMSOrderID)
            End If
        Catch ex As Exception
            'log error
            Logging.LogException(ex, "UploadFixedCustomerOrder")
        End Try
    End Function

    ''' <summary>
    ''' Matches the company's orders whose checkout date falls on dteDate, from 00:00:00 to
    ''' 23:59:59. The query has no ORDER BY, so when several match, which OrderID comes back is not
    ''' fixed. Errors return 0, the same as not found.
    ''' </summary>
    Public Function CheckSMSOrderExists(ByVal lngCompanyID As Long, ByVal dteDate As Date) As Long
        Dim strSQL As String

        Try
            CheckSMSOrderExists = 0

            strSQL = "SELECT OrderID FROM Orders " & _
            " WHERE (CompanyID = " & lngCompanyID & ") AND " & _
            "(OrderCheckoutDate BETWEEN CONVERT(DATETIME, '" & Format(dteDate, "yyyy-MM-dd") & " 00:00:00', 102) AND " & _
            "CONVERT(DATETIME, '" & Format(dteDate, "yyyy-MM-dd") & " 23:59:59', 102))"

            Dim ds As DataSet = ReturnSQLDatabaseTableDatasetSMS(strSQL)
            If ds.Tables(0).Rows.Count > 0 AndAlso Not IsDBNull(ds.Tables(0).Rows(0)(0)) Then
                CheckSMSOrderExists = ds.Tables(0).Rows(0)(0)
            End If
        Catch ex As Exception
            'log error
            Logging.LogException(ex, "CheckSMSOrderExists")
        End Try
    End Function
    ''' <summary>
    ''' Builds the same Orders row as the mobile upload, but with the date and company spliced in as
    ''' text. OrderedDate and OrderCheckoutDate both get dteDate at midnight. The result is the new
    ''' OrderID, or 0 on error.
    ''' </summary>
    Public Function InsertNewSMSOrder(ByVal lngCompanyID As Long, ByVal dteDate As Date, ByVal strOrderNo As String, ByVal strInstructions As String, ByVal strNote As String) As Long
        Dim strSQL As String

        Try
            InsertNewSMSOrder = 0

            strSQL = "INSERT INTO [Orders] ([EmployeeID], [OrderedDate], [OrderInstructions], [OrderPackaged], [OrderPickup], [OrderCheckoutDate], [OrderInactive], [OrderNo], [OrderHalfPackaged], [CompanyID], [OrderNote], [OrderDelivery], [OrderExported], [OrderReady], [OrderHookCount], [OrderCartonCount], [OrderAccountID], [OrderSlip], [OrderLockDateTime], [OrderLocked]) " & _
            "VALUES(" & GetConfigKeyValue("DefaultSMSMobileSalesEmployee") & ", " & _
            "CONVERT(DATETIME, '" & Format(dteDate, "yyyy-MM-dd 00:00:00") & "', 102), " & _
            "'" & Replace(strInstructions, "'", "''") & "', " & _
            "0, " & _
            "0, " & _
            "CONVERT(DATETIME, '" & Format(dteDate, "yyyy-MM-dd 00:00:00") & "', 102), " & _
            "1, " & _
            "'" & Replace(strOrderNo, "'", "''") & "', " & _
            "0, " & _
            lngCompanyID & ", " & _
            "'" & Replace(strNote, "'", "''") & "', " & _
            "0, " & _
            "0, " & _
            "0, " & _
            "NULL, " & _
            "NULL, " & _
            "NULL, " & _
            "0, " & _
            "NULL, " & _
            "NULL) " & _
            "SELECT SCOPE_IDENTITY()"

            Dim dsInsert As DataSet = ReturnSQLDatabaseTableDatasetSMS(strSQL)
            ' The identity value is converted to Long implicitly.
            Dim lngOrderId As Long = dsInsert.Tables(0).Rows(0)(0)
            dsInsert.Dispose()
            InsertNewSMSOrder = lngOrderId
        Catch ex As Exception
            'log error
            Logging.LogException(ex, "InsertNewSMSOrder")
        End Try
    End Function
    ''' <summary>
    ''' Merges rows into an existing order: a product not yet on the order becomes a new line, and a
    ''' product already there has its quantity and weight added. A failing row is logged and
    ''' skipped, and the rest still go through.
    ''' </summary>
    Private Sub UpdateFixedCustomerOrderDetails(ByVal ds As System.Data.DataSet, ByVal lngOrderID As Long)
        Dim strSQL As String
        Dim row As DataRow
        Dim intOrderDetailsCount As Integer

        Try
            ' New lines are numbered on from the order's last line.
            intOrderDetailsCount = GetFieldFromTableSMS("MAX(OrderDetailsID)", "OrdersDetails", "(OrderID = " & lngOrderID & ")")
            ' Each row supplies ProductBarcode, Quantity and Weight.
            For Each row In ds.Tables(0).Rows
                Try
                    If lngOrderID = 0 Then Exit For
                    ' Because each insert is visible to the next check, a barcode that appears
                    ' twice in ds is inserted once and then merged once.
                    If Not CheckSMSProductOnOrder(lngOrderID, GetProductIDByEANCodeFromSMS(row("ProductBarcode"))) Then
                        ' With the order's highest OrderDetailsID at 4, new lines get 5, 6 and on.
                        ' An order with no lines gives MAX as NULL, read as 0, so its first line
                        ' is 1.
                        intOrderDetailsCount = intOrderDetailsCount + 1
                        strSQL = "INSERT INTO [dbo].[OrdersDetails] ([OrderID], [ProductID], [OrderItemType], [ItemUnitPrice], [ItemQuantity], [OrderItemWeight], [ProductPick], [PriceChangeReason], [OrderItemWeightBased], [InPickingList], [OrderItemNote], [OrderItemQuantity], [OrderDetailsID], [OrderItemPickInfo]) " & _
                    "VALUES(" & lngOrderID & ", " & GetProductIDByEANCodeFromSMS(row("ProductBarcode")) & ", @ProductType, 0, @Quantity, @Weight, 1, " & _
                    "'', " & _
                      IIf(GetProductWBByEANCodeFromSMS(row("ProductBarcode")), 1, 0) & ", " & _
                      "0, " & _
                    "'', " & _
                    "@Quantity, " & _
                    intOrderDetailsCount & ", " & _
                    "NULL)"
                    Else
                        ' The sums are worked out here and spliced in. OrderItemQuantity is set
                        ' from ItemQuantity plus Quantity, so an existing ItemQuantity of 3 with
                        ' an incoming 2 sets both columns to 5.
                        strSQL = "UPDATE OrdersDetails SET ItemQuantity = " & CSng(GetFieldFromTableSMS("ItemQuantity", "OrdersDetails", "(OrderID = " & lngOrderID & ") AND (ProductID = " & GetProductIDByEANCodeFromSMS(row("ProductBarcode")) & ")")) + row("Quantity") & ", " & _
                                 "OrderItemQuantity = " & CSng(GetFieldFromTableSMS("ItemQuantity", "OrdersDetails", "(OrderID = " & lngOrderID & ") AND (ProductID = " & GetProductIDByEANCodeFromSMS(row("ProductBarcode")) & ")")) + row("Quantity") & ", " & _
                                 "OrderItemWeight = " & CSng(GetFieldFromTableSMS("OrderItemWeight", "OrdersDetails", "(OrderID = " & lngOrderID & ") AND (ProductID = " & GetProductIDByEANCodeFromSMS(row("ProductBarcode")) & ")")) + row("Weight") & " " & _
                                 "WHERE (OrderID = " & lngOrderID & ") AND (ProductID = " & GetProductIDByEANCodeFromSMS(row("ProductBarcode")) & ")"
                    End If

                    ' The same three parameters go with both statements; the UPDATE text
                    ' references none of them.
                    SqlHelper.ExecuteDataset(My.Settings.ConnectionStringSMS, CommandType.Text, strSQL, _
                        New SqlParameter("@ProductType", GetProductTypeByEANCodeFromSMS(row("ProductBarcode")).ToString()), _
                        New SqlParameter("@Quantity", row("Quantity")), _
                        New SqlParameter("@Weight", row("Weight")))
                Catch ex As Exception
                    'log error
                    Logging.LogException(ex, "UpdateFixedCustomerOrderDetails")
                End Try
            Next
        Catch ex As Exception
            'log error
            Logging.LogException(ex, "UpdateFixedCustomerOrderDetails")
        End Try
    End Sub
    ''' <summary>
    ''' Inserts every row as a new line numbered from 1, since intOrderDetailsCount starts at the
    ''' Integer default of 0. Two rows with the same barcode give two lines for that product. The
    ''' weight-based flag comes from the product lookup.
    ''' </summary>
    Private Sub InsertFixedCustomerOrderDetails(ByVal ds As System.Data.DataSet, ByVal lngOrderID As Long)
        Dim strSQL As String
        Dim row As DataRow
        Dim intOrderDetailsCount As Integer

        Try
            For Each row In ds.Tables(0).Rows
                Try
                    ' Stops when the order could not be created.
                    If lngOrderID = 0 Then Exit For
                    intOrderDetailsCount = intOrderDetailsCount + 1
                    strSQL = "INSERT INTO [OrdersDetails] ([OrderID], [ProductID], [OrderItemType], [ItemUnitPrice], [ItemQuantity], [OrderItemWeight], [ProductPick], [PriceChangeReason], [OrderItemWeightBased], [InPickingList], [OrderItemNote], [OrderItemQuantity], [OrderDetailsID], [OrderItemPickInfo]) " & _
                    "VALUES(" & lngOrderID & ", " & GetProductIDByEANCodeFromSMS(row("ProductBarcode")) & ", @ProductType, 0, @Quantity, @Weight, 1, " & _
                    "'', " & _
                      IIf(GetProductWBByEANCodeFromSMS(row("ProductBarcode")), 1, 0) & ", " & _
                      "0, " & _
                    "'', " & _
                    "@Quantity, " & _
                    intOrderDetailsCount & ", " & _
                    "NULL)"

                    SqlHelper.ExecuteDataset(My.Settings.ConnectionStringSMS, CommandType.Text, strSQL, _
                        New SqlParameter("@ProductType", GetProductTypeByEANCodeFromSMS(row("ProductBarcode")).ToString()), _
                        New SqlParameter("@Quantity", row("Quantity")), _
                        New SqlParameter("@Weight", row("Weight")))
                Catch ex As Exception
                    'log error
                    Logging.LogException(ex, "InsertFixedCustomerOrderDetails")
                End Try
            Next
        Catch ex As Exception
            'log error
            Logging.LogException(ex, "InsertFixedCustomerOrderDetails")
        End Try
    End Sub

    ''' <summary>
    ''' True when any line on the order has the product. An error also gives False, which makes the
    ''' caller insert a new line rather than merge.
    ''' </summary>
    Private Function CheckSMSProductOnOrder(ByVal lngOrderID As Long, ByVal lngProductID As Long) As Boolean
        Dim strSQL As String

        Try
            CheckSMSProductOnOrder = False

            strSQL = "SELECT OrderID FROM OrdersDetails " & _
            " WHERE (OrderID = " & lngOrderID & ") AND (ProductID = " & lngProductID & ")"

            Dim ds As DataSet = ReturnSQLDatabaseTableDatasetSMS(strSQL)
            If ds.Tables(0).Rows.Count > 0 AndAlso Not IsDBNull(ds.Tables(0).Rows(0)(0)) Then
                CheckSMSProductOnOrder = True
            End If
        Catch ex As Exception
            'log error
            Logging.LogException(ex, "CheckSMSProductOnOrder")
        End Try
    End Function

    ''' <summary>
    ''' Builds SELECT field FROM table WHERE criteria from the three strings and returns the first
    ''' column of the first row as an untyped Object. No rows, NULL or an error all give 0.
    ''' </summary>
    Public Function GetFieldFromTable(ByVal strFieldName As String, ByVal strTable As String, ByVal strCriteria As String)

        Try
            GetFieldFromTable = 0

            Dim ds As DataSet = ReturnSQLDatabaseTableDataset("SELECT " & strFieldName & " FROM " & strTable & " WHERE " & strCriteria)
            If ds.Tables(0).Rows.Count > 0 Then
                If Not IsDBNull(ds.Tables(0).Rows(0)(0)) Then
                    GetFieldFromTable = ds.Tables(0).Rows(0)(0)
                Else
                    GetFieldFromTable = 0
                End If
            Else
                GetFieldFromTable = 0
            End If
        Catch ex As Exception
            'log error
            Logging.LogException(ex, "GetFieldFromTable")
        End Try
    End Function

    ''' <summary>
    ''' Same lookup against the SMS database. An aggregate such as MAX over no rows returns one NULL
    ''' row, which also comes back as 0.
    ''' </summary>
    Public Function GetFieldFromTableSMS(ByVal strFieldName As String, ByVal strTable As String, ByVal strCriteria As String)

        Try
            GetFieldFromTableSMS = 0

            Dim ds As DataSet = ReturnSQLDatabaseTableDatasetSMS("SELECT " & strFieldName & " FROM " & strTable & " WHERE " & strCriteria)
            If ds.Tables(0).Rows.Count > 0 Then
                If Not IsDBNull(ds.Tables(0).Rows(0)(0)) Then
                    GetFieldFromTableSMS = ds.Tables(0).Rows(0)(0)
                Else
                    GetFieldFromTableSMS = 0
                End If
            Else
                GetFieldFromTableSMS = 0
            End If
        Catch ex As Exception
            'log error
            Logging.LogException(ex, "GetFieldFromTableSMS")
        End Try
    End Function

End Class
