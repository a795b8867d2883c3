''' <summary>
''' Goods in and out, and the stock levels that processing them changes.
''' </summary>
Public Class GoodsAndStockTests

    ''' <summary>
    ''' The product is recreated with zero count and weight, so level checks start from nothing.
    ''' </summary>
    Private Shared Sub InsertProduct(strCode As String, Optional lngEAN As Long = 0)
        RunSql("DELETE FROM PRODUCT WHERE fldProductCode = '" & strCode & "'")
        RunSql("INSERT INTO PRODUCT (fldProductCode, fldProductEANBarcode, fldProductLevel, fldProductLevelWeight) VALUES ('" & strCode & "', " & lngEAN & ", 0, 0)")
    End Sub

    ''' <summary>
    ''' "0.###" drops trailing zeros, so 15 shows as "15" and 4.75 as "4.75".
    ''' </summary>
    Private Shared Function Level(strCode As String) As String
        Dim dsProduct As DataSet = NewService().GetProductDate(strCode)
        Return CDec(dsProduct.Tables(0).Rows(0)("fldProductLevel")).ToString("0.###") & " / " & CDec(dsProduct.Tables(0).Rows(0)("fldProductLevelWeight")).ToString("0.###") & " kg"
    End Function

    <Fact>
    Public Sub SearchCustomerByStringListsMatchesAsCsv()
        RunSql("DELETE FROM CUSTOMER WHERE fldCustomerName LIKE '%Brien%'")
        Dim lngFirst As Long = CLng(RunSql("INSERT INTO CUSTOMER (fldCustomerName) VALUES ('O''Brien Meats'); SELECT SCOPE_IDENTITY()"))
        Dim lngSecond As Long = CLng(RunSql("INSERT INTO CUSTOMER (fldCustomerName) VALUES ('Brien Deli'); SELECT SCOPE_IDENTITY()"))
        Dim svc = NewService()
        ' The search ignores case and returns "name,id" lines, each ending in CrLf, sorted by
        ' name. The apostrophe in the search text still matches, and no match gives Nothing.
        Assert.Equal("Brien Deli," & lngSecond & vbCrLf & "O'Brien Meats," & lngFirst & vbCrLf, svc.SearchCustomerByString("brien"))
        Assert.Equal("O'Brien Meats," & lngFirst & vbCrLf, svc.SearchCustomerByString("o'brien"))
        Assert.Null(svc.SearchCustomerByString("no such customer"))
    End Sub

    <Fact>
    Public Sub InsertNewDeliveryGivesTheNewID()
        Dim lngID As Long = NewService().InsertNewDelivery("ABC123", 5, 17, "back dock")
        Assert.Equal("ABC123|5|17|back dock", RunSql("SELECT fldDeliveryTruckRegNo || '|' || fldOperatorCode || '|' || fldCustomerID || '|' || fldDeliveryNote FROM DELIVERY WHERE fldDeliveryID = " & lngID))
    End Sub

    <Fact>
    Public Sub InsertNewGoodsReceivedGivesTheNewID()
        Dim lngID As Long = NewService().InsertNewGoodsReceived("PO-1", "Farm Supplies", "chilled", 6)
        ' The trailing 0 is the processed flag, which is false for a new receipt.
        Assert.Equal("PO-1|Farm Supplies|chilled|6|0", RunSql("SELECT fldGoodsReceivedOrderNo || '|' || fldGoodsReceivedSupplierName || '|' || fldGoodsReceivedNote || '|' || fldOperatorCode || '|' || fldGoodsReceivedProcessed FROM GoodsReceived WHERE fldGoodsReceivedID = " & lngID))
    End Sub

    <Fact>
    Public Sub InsertNewGoodsDespatchedGivesTheNewID()
        Dim lngID As Long = NewService().InsertNewGoodsDespatched("SO-9", "City Grill", "urgent", 8)
        Assert.Equal("SO-9|City Grill|urgent|8|0", RunSql("SELECT fldGoodsDespatchedOrderNo || '|' || fldGoodsDespatchedCustomerName || '|' || fldGoodsDespatchedNote || '|' || fldOperatorCode || '|' || fldGoodsDespatchedProcessed FROM GoodsDespatched WHERE fldGoodsDespatchedID = " & lngID))
    End Sub

    <Fact>
    Public Sub ProcessGoodsReceivedAddsTodaysLinesOnce()
        InsertProduct("GR-TEST")
        Dim svc = NewService()
        Dim lngID As Long = svc.InsertNewGoodsReceived("PO-2", "Farm", "", 1)
        RunSql("INSERT INTO GoodsReceivedDetails VALUES (" & lngID & ", 'GR-TEST', 10.5, 2), (" & lngID & ", 'GR-TEST', 4.5, 1)")
        svc.ProcessGoodsReceived()
        ' Two lines, 10.5 kg × 2 and 4.5 kg × 1, give 3 pieces and 15 kg. The second run changes
        ' nothing because the receipt is already processed.
        Assert.Equal("3 / 15 kg", Level("GR-TEST"))
        svc.ProcessGoodsReceived()
        Assert.Equal("3 / 15 kg", Level("GR-TEST"))
    End Sub

    <Fact>
    Public Sub ProcessGoodsDespatchedTakesWeighedLinesUnlessExportOnly()
        InsertProduct("GD-TEST")
        Dim svc = NewService()
        SetConfig("DefaultUpdateLevelExportOnly", "false")
        Dim lngID As Long = svc.InsertNewGoodsDespatched("SO-2", "Grill", "", 1)
        RunSql("INSERT INTO GoodsDespatchedDetails VALUES (" & lngID & ", 'GD-TEST', 5, 1), (" & lngID & ", 'GD-TEST', 0, 4)")
        svc.ProcessGoodsDespatched()
        ' With the setting false, the weighed line (5 kg, 1 piece) is taken off. The line with
        ' weight 0 is not.
        Assert.Equal("-1 / -5 kg", Level("GD-TEST"))
        SetConfig("DefaultUpdateLevelExportOnly", "True")
        lngID = svc.InsertNewGoodsDespatched("SO-3", "Grill", "", 1)
        RunSql("INSERT INTO GoodsDespatchedDetails VALUES (" & lngID & ", 'GD-TEST', 7, 2)")
        svc.ProcessGoodsDespatched()
        ' With the setting true, no stock is taken, yet the despatch is still marked processed.
        Assert.Equal("-1 / -5 kg", Level("GD-TEST"))
        Assert.True(CBool(RunSql("SELECT fldGoodsDespatchedProcessed FROM GoodsDespatched WHERE fldGoodsDespatchedID = " & lngID)))
    End Sub

    <Fact>
    Public Sub ProcessSubOperationTakesStockOfTheProductWithItsEAN()
        InsertProduct("SO-TEST", 9300000000555)
        RunSql("INSERT INTO SubOperation (fldSubOperationDate, fldSubOperationProductEAN, fldSubOperationWeight, fldSubOperationCount) VALUES (GETDATE(), 9300000000555, 2.5, 1)")
        Dim svc = NewService()
        svc.ProcessSubOperation()
        svc.ProcessSubOperation()
        ' The EAN links the sub-operation to the product. Two runs take 1 piece and 2.5 kg only
        ' once.
        Assert.Equal("-1 / -2.5 kg", Level("SO-TEST"))
    End Sub

    <Fact>
    Public Sub UpdateProductLevelCountAddsToTheLevels()
        InsertProduct("UL-TEST")
        Dim svc = NewService()
        svc.UpdateProductLevelCount("UL-TEST", 3.5F, 2)
        svc.UpdateProductLevelCount("UL-TEST", 1.25F, 1)
        ' Levels accumulate: 2 + 1 = 3 pieces and 3.5 + 1.25 = 4.75 kg.
        Assert.Equal("3 / 4.75 kg", Level("UL-TEST"))
        ' An unknown product code gives an empty table, not an error.
        Assert.Equal(0, svc.GetProductDate("NO-SUCH").Tables(0).Rows.Count)
    End Sub

End Class
