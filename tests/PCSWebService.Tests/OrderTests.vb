''' <summary>
''' Remote shop, mobile and fixed-customer orders in database SMS, priced by CONFIG in PCS.
''' </summary>
Public Class OrderTests

    ''' <summary>
    ''' Deletes any product with the same PLU or EAN first, so reruns never leave two products
    ''' matching one code. The SCOPE_IDENTITY in the same batch returns the new ProductID. The True
    ''' argument is passed with every query on the SMS tables in these tests.
    ''' </summary>
    Private Shared Function InsertProduct(strPLU As String, lngEAN As Long, decCost As Decimal, blnWeightBased As Boolean) As Long
        RunSql("DELETE FROM Product WHERE ProductPLUCode = '" & strPLU & "' OR ProductEANBarcode = " & lngEAN, True)
        Return CLng(RunSql("INSERT INTO Product (ProductPLUCode, ProductDescription, ProductEANBarcode, ProductCost, ProductWeightBased, ProductTypeOrder) VALUES ('" & strPLU & "', 'Test " & strPLU & "', " & lngEAN & ", " & decCost & ", " & If(blnWeightBased, 1, 0) & ", 'KG'); SELECT SCOPE_IDENTITY()", True))
    End Function

    ''' <summary>
    ''' Renders each order line as ProductID:price x quantity/weight kg/weight-based/item type,
    ''' ordered by ProductID so the array order is fixed. The format "0.00" keeps two decimals on
    ''' the price, and "0.###" drops trailing zeros, so a quantity of 2.5 prints as 2.5 and a weight
    ''' of 0 prints as 0.
    ''' </summary>
    Private Shared Function OrderLines(lngOrder As Long) As String()
        Dim dsLines As DataSet = NewService().GetDataSetSMS("SELECT ProductID, ItemUnitPrice, ItemQuantity, OrderItemWeight, OrderItemWeightBased, OrderItemType FROM OrdersDetails WHERE OrderID = " & lngOrder & " ORDER BY ProductID")
        Return dsLines.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0) & ":" & CDec(r(1)).ToString("0.00") & "x" & CDec(r(2)).ToString("0.###") & "/" & CDec(r(3)).ToString("0.###") & "kg/" & CBool(r(4)) & "/" & r(5))).ToArray()
    End Function

    ''' <summary>
    ''' Counts all orders; comparing the count before and after a failed insert shows that the
    ''' failure left no order behind.
    ''' </summary>
    Private Shared Function OrderCount() As Long
        Return CLng(RunSql("SELECT COUNT(*) FROM Orders", True))
    End Function

    ''' <summary>
    ''' Sets the employee, pricing method, percentage and item type that the order inserts read from
    ''' CONFIG, so each test starts from known values.
    ''' </summary>
    Private Shared Sub PricingConfig(strMethod As String)
        SetConfig("DefaultRemoteOrderEmployeeID", "12")
        SetConfig("WebServiceOrderInsertPricingMethod", strMethod)
        SetConfig("WebServiceOrderInsertPricingPercentage", "15")
        SetConfig("WebServiceOrderItemType", "EACH")
    End Sub

    <Fact>
    Public Sub InsertNewOrderPricesLinesByConfigAndRollsBackOnAnUnknownEAN()
        Dim lngRump As Long = InsertProduct("ORD-RUMP", 9300000000701, 8.5D, True)
        Dim lngMince As Long = InsertProduct("ORD-MINCE", 9300000000702, 5.1D, False)
        Dim dsOrder As New DataSet()
        ' The order is an unnamed table whose columns are EAN and QTY, with one row per line.
        Dim dtLines As DataTable = dsOrder.Tables.Add()
        dtLines.Columns.Add("EAN", GetType(Long))
        dtLines.Columns.Add("QTY", GetType(Decimal))
        dtLines.Rows.Add(9300000000701L, 2.5D)
        dtLines.Rows.Add(9300000000702L, 3D)
        Dim svc = NewService()

        PricingConfig("GP")
        ' The company ID passed in, 31, is stored on the order.
        Assert.True(svc.InsertNewOrder(dsOrder, 31))
        Dim lngOrder As Long = CLng(RunSql("SELECT MAX(OrderID) FROM Orders", True))
        ' The instructions, the company and the employee from DefaultRemoteOrderEmployeeID are
        ' joined into one string for the check.
        Assert.Equal("REMOTE SHOP ORDER|31|12", RunSql("SELECT OrderInstructions || '|' || CompanyID || '|' || EmployeeID FROM Orders WHERE OrderID = " & lngOrder, True))
        ' With GP at 15, the prices equal the cost divided by 0.85: 8.50 gives 10.00 and 5.10
        ' gives 6.00. A 15% markup would give 9.78 instead. The weight is 0, the item type comes
        ' from CONFIG, and the weight-based flag is copied from each product.
        Assert.Equal({lngRump & ":10.00x2.5/0kg/True/EACH", lngMince & ":6.00x3/0kg/False/EACH"}, OrderLines(lngOrder))

        PricingConfig("REPRICE")
        Assert.True(svc.InsertNewOrder(dsOrder, 31))
        lngOrder = CLng(RunSql("SELECT MAX(OrderID) FROM Orders", True))
        ' REPRICE leaves the pricing for later, marking the order with these instructions and a
        ' price of 0.00 on each line.
        Assert.Equal("[Reprice Order]", RunSql("SELECT OrderInstructions FROM Orders WHERE OrderID = " & lngOrder, True))
        Assert.Equal({lngRump & ":0.00x2.5/0kg/True/EACH", lngMince & ":0.00x3/0kg/False/EACH"}, OrderLines(lngOrder))

        ' An unknown EAN added after two valid lines makes the whole insert fail, and the order
        ' count shows that nothing from the valid lines was kept.
        dtLines.Rows.Add(9300000000799L, 1D)
        Dim lngOrders As Long = OrderCount()
        Assert.False(svc.InsertNewOrder(dsOrder, 31))
        Assert.Equal(lngOrders, OrderCount())
    End Sub

    <Fact>
    Public Sub InsertNewOrderWithDateFindsProductsByIDPluOrEAN()
        Dim lngRump As Long = InsertProduct("ORD-RUMP", 9300000000701, 8.5D, True)
        ' A product without an EAN or a PLU does not stop orders for the others.
        RunSql("DELETE FROM Product WHERE ProductDescription = 'No codes'; INSERT INTO Product (ProductDescription, ProductCost) VALUES ('No codes', 1)", True)
        PricingConfig("GP")
        Dim svc = NewService()
        ' Each pass builds an order keyed by one column name, ID, PLU or EAN, and the service
        ' picks the product lookup from that column. PLU is a string, while ID and EAN are Long.
        For Each strColumn In {"ID", "PLU", "EAN"}
            Dim dtOrder As New DataTable("Order")
            dtOrder.Columns.Add(strColumn, If(strColumn = "PLU", GetType(String), GetType(Long)))
            dtOrder.Columns.Add("QTY", GetType(Decimal))
            dtOrder.Rows.Add(If(strColumn = "ID", CObj(lngRump), If(strColumn = "PLU", CObj("ORD-RUMP"), CObj(9300000000701L))), 4D)
            ' The delivery date is passed with a time of day.
            Dim oidResult As OrderInsertDetails = svc.InsertNewOrderWithDate(dtOrder, 32, #6/30/2026 3:00:00 PM#)
            Assert.True(oidResult.Success)
            ' The returned delivery date keeps only the date and drops the time.
            Assert.Equal(#6/30/2026#, oidResult.DeliverDate)
            ' The ordered date is today at noon, not the current time.
            Assert.Equal(Date.Today.AddHours(12), oidResult.OrderedDate)
            ' The first six characters of the PO number are today's date in yyMMdd form.
            Assert.Equal(Date.Now.ToString("yyMMdd"), oidResult.PONumber.Substring(0, 6))
            Assert.Equal({lngRump & ":10.00x4/0kg/True/EACH"}, OrderLines(oidResult.OrderID))
            ' The checkout date stored on the order is the delivery date.
            Assert.Equal(#6/30/2026#, CDate(RunSql("SELECT OrderCheckoutDate FROM Orders WHERE OrderID = " & oidResult.OrderID, True)))
        Next
        Dim dtBad As New DataTable("Order")
        dtBad.Columns.Add("PLU", GetType(String))
        dtBad.Columns.Add("QTY", GetType(Decimal))
        dtBad.Rows.Add("ORD-RUMP", 1D)
        ' One unknown PLU makes the order fail, with OrderID 0 and no order kept, even though the
        ' first line is valid.
        dtBad.Rows.Add("NO-SUCH-PLU", 1D)
        Dim lngOrders As Long = OrderCount()
        Dim oidBad As OrderInsertDetails = svc.InsertNewOrderWithDate(dtBad, 32, Date.Today)
        Assert.False(oidBad.Success)
        Assert.Equal(0L, oidBad.OrderID)
        Assert.Equal(lngOrders, OrderCount())
    End Sub

    <Fact>
    Public Sub UploadNewMobileOrdersAddsEachOrderWithItsLines()
        Dim lngRump As Long = InsertProduct("ORD-RUMP", 9300000000701, 8.5D, True)
        SetConfig("DefaultSMSMobileSalesEmployee", "14")
        Dim dsUpload As New DataSet()
        Dim dtOrders As DataTable = dsUpload.Tables.Add("Orders")
        ' These columns are added without a type, so they hold strings; only the two date columns
        ' are typed.
        For Each strColumn In {"fldOrderID", "fldOrderInstructions", "fldOrderNo", "fldOrderOrderNote", "fldCompanyID"}
            dtOrders.Columns.Add(strColumn)
        Next
        dtOrders.Columns.Add("fldOrderedDate", GetType(Date))
        dtOrders.Columns.Add("fldOrderCheckoutDate", GetType(Date))
        ' fldOrderID is only the upload's own key, which ties lines to their order header.
        dtOrders.Rows.Add(1, "Ring first", "MOB-1", "Van 2", 33, #7/1/2026 9:30:00 AM#, #7/2/2026#)
        Dim dtLines As DataTable = dsUpload.Tables.Add("Lines")
        For Each strColumn In {"fldOrderID", "fldProductEANBarcode", "fldProductType", "fldOrderItemNote"}
            dtLines.Columns.Add(strColumn)
        Next
        dtLines.Columns.Add("fldQty", GetType(Decimal))
        dtLines.Columns.Add("fldWeight", GetType(Decimal))
        dtLines.Columns.Add("fldProductWeightBase", GetType(Boolean))
        dtLines.Rows.Add(1, 9300000000701L, "KG", "trim", 2D, 5.5D, True)
        ' This line points at upload order 2, which has no header row, so it is never stored; only
        ' one line is expected below.
        dtLines.Rows.Add(2, 9300000000701L, "KG", "other order", 9D, 9D, True)

        ' The result is not a Boolean itself, so CBool converts it before the check.
        Assert.True(CBool(NewService().UploadNewMobileOrders(dsUpload)))

        Dim lngOrder As Long = CLng(RunSql("SELECT MAX(OrderID) FROM Orders", True))
        ' The ordered date is stored at midnight although the upload gave a time. The employee
        ' comes from DefaultSMSMobileSalesEmployee, not from the upload.
        Assert.Equal("MOB-1|Ring first|Van 2|33|14|2026-07-01 00:00:00.000|2026-07-02 00:00:00.000", RunSql("SELECT OrderNo || '|' || OrderInstructions || '|' || OrderNote || '|' || CompanyID || '|' || EmployeeID || '|' || OrderedDate || '|' || OrderCheckoutDate FROM Orders WHERE OrderID = " & lngOrder, True))
        ' The quantity, the weight and the item type come from the upload line, and the price is
        ' left at 0.00.
        Assert.Equal({lngRump & ":0.00x2/5.5kg/True/KG"}, OrderLines(lngOrder))
        ' An order with a line that cannot be stored is not kept, and the upload says so.
        dtOrders.Rows.Add(3, "", "MOB-3", "", 33, #7/1/2026#, #7/2/2026#)
        dtLines.Rows.Add(3, 9300000000701L, "KG", "", 1D, 1D, True)
        ' The second line of order 3 has a null weight-base value, which is the line that cannot
        ' be stored.
        dtLines.Rows.Add(3, 9300000000701L, "KG", "", 1D, 1D, DBNull.Value)
        ' Removes order 1, so that this upload holds only order 3.
        dtOrders.Rows.RemoveAt(0)
        Assert.False(CBool(NewService().UploadNewMobileOrders(dsUpload)))
        Assert.Equal(0L, CLng(RunSql("SELECT COUNT(*) FROM Orders WHERE OrderNo = 'MOB-3'", True)))
    End Sub

    <Fact>
    Public Sub UploadFixedCustomerOrderAddsToTheDaysOrder()
        Dim lngRump As Long = InsertProduct("ORD-RUMP", 9300000000701, 8.5D, True)
        Dim lngMince As Long = InsertProduct("ORD-MINCE", 9300000000702, 5.1D, False)
        SetConfig("DefaultSMSMobileSalesEmployee", "14")
        ' The company, note and employee of the fixed-customer order all come from CONFIG.
        SetConfig("DefaultSMSFixedCustomerOrderCompanyID", "34")
        SetConfig("DefaultSMSFixedCustomerOrderNote", "Standing order")
        ' Removes the company's earlier orders so the first upload must create one.
        RunSql("DELETE FROM Orders WHERE CompanyID = 34", True)
        Dim dsUpload As New DataSet()
        Dim dtLines As DataTable = dsUpload.Tables.Add("Lines")
        dtLines.Columns.Add("ProductBarcode", GetType(Long))
        dtLines.Columns.Add("Quantity", GetType(Decimal))
        dtLines.Columns.Add("Weight", GetType(Decimal))
        dtLines.Rows.Add(9300000000701L, 1D, 2.5D)
        Dim svc = NewService()
        Dim dteTomorrow As Date = Date.Today.AddDays(1)

        ' The first upload creates the company's order for the given day, with the configured note
        ' and that day as its checkout date.
        svc.UploadFixedCustomerOrder(dsUpload, dteTomorrow)
        Dim lngOrder As Long = CLng(RunSql("SELECT OrderID FROM Orders WHERE CompanyID = 34", True))
        Assert.Equal("Standing order|" & Format(dteTomorrow, "yyyy-MM-dd") & " 00:00:00.000", RunSql("SELECT OrderNote || '|' || OrderCheckoutDate FROM Orders WHERE OrderID = " & lngOrder, True))
        ' The upload carries no item type, yet the lines read KG, which is the ProductTypeOrder
        ' that InsertProduct gives every product.
        Assert.Equal({lngRump & ":0.00x1/2.5kg/True/KG"}, OrderLines(lngOrder))

        ' The second upload repeats the first row and adds a mince line.
        dtLines.Rows.Add(9300000000702L, 3D, 0D)
        svc.UploadFixedCustomerOrder(dsUpload, dteTomorrow)
        ' A second upload for the same day adds to the existing order instead of creating a new
        ' one.
        Assert.Equal(1L, CLng(RunSql("SELECT COUNT(*) FROM Orders WHERE CompanyID = 34", True)))
        ' The repeated product is merged into its existing line: quantity 1+1 gives 2 and weight
        ' 2.5+2.5 gives 5. The mince line is new, with quantity 3 and weight 0.
        Assert.Equal({lngRump & ":0.00x2/5kg/True/KG", lngMince & ":0.00x3/0kg/False/KG"}, OrderLines(lngOrder))
    End Sub

    <Fact>
    Public Sub UploadOrderPickedAnswersTrue()
        ' Even an empty DataSet gives True.
        Assert.True(NewService().UploadOrderPicked(1, New DataSet()))
    End Sub

End Class
