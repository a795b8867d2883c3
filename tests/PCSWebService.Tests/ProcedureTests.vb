''' <summary>
''' Jobs that run stored procedures: the tests create their own through ExecuteSQLStatement, and
''' the boning-room carton goes through the schema's InsertBoningRoomTransaction.
''' </summary>
Public Class ProcedureTests

    <Fact>
    Public Sub GetDataSetRunsAProcedureWithItsParameterValues()
        Dim svc = NewService()
        ' The test procedure is created through the service itself, and ExecuteSQLStatement
        ' returns True when it succeeds.
        Assert.True(svc.ExecuteSQLStatement("CREATE PROCEDURE TestCustomersNamed @Name varchar(100) AS SELECT fldCustomerID, fldCustomerName FROM CUSTOMER WHERE fldCustomerName = @Name"))
        RunSql("INSERT INTO CUSTOMER (fldCustomerName) VALUES ('Procedure Butchers')")
        ' The procedure name is followed by the parameter values in the procedure's parameter
        ' order.
        Dim dsResult As DataSet = svc.GetDataSet("", "TestCustomersNamed", {"Procedure Butchers"})
        Assert.Equal(1, dsResult.Tables(0).Rows.Count)
        Assert.Equal("Procedure Butchers", dsResult.Tables(0).Rows(0)("fldCustomerName"))
    End Sub

    <Fact>
    Public Sub ExecuteNonQueryGivesTheRowsTheProcedureChanged()
        Dim svc = NewService()
        Assert.True(svc.ExecuteSQLStatement("CREATE PROCEDURE TestSetKillNote @KillNumber bigint, @Note varchar(50) AS UPDATE [KILL] SET fldKillNote = @Note WHERE fldKillNumber = @KillNumber"))
        ' Recreates kill 4201 so the update below affects exactly one row.
        RunSql("DELETE FROM [KILL] WHERE fldKillNumber = 4201")
        RunSql("INSERT INTO [KILL] (fldKillNumber) VALUES (4201)")
        ' ExecuteNonQuery returns the count of rows the procedure changed: 1 here, and 0 for kill
        ' 4299, which does not exist.
        Assert.Equal(1, svc.ExecuteNonQuery("", "TestSetKillNote", {4201L, "bruised"}))
        Assert.Equal("bruised", RunSql("SELECT fldKillNote FROM [KILL] WHERE fldKillNumber = 4201"))
        Assert.Equal(0, svc.ExecuteNonQuery("", "TestSetKillNote", {4299L, "none"}))
    End Sub

    <Fact>
    Public Sub ProcedureCallsWithTooFewValuesAreRefused()
        Dim svc = NewService()
        Assert.True(svc.ExecuteSQLStatement("CREATE PROCEDURE TestSetKillGrade @KillNumber bigint, @Grade varchar(10) AS UPDATE [KILL] SET fldKillNote = @Grade WHERE fldKillNumber = @KillNumber"))
        ' With fewer values than parameters, ExecuteNonQuery raises ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() svc.ExecuteNonQuery("", "TestSetKillGrade", {4201L}))
        ' GetDataSet with no values still reaches the server, which rejects the call for the
        ' missing first parameter.
        Dim exMissing = Assert.Throws(Of SqlClient.SqlException)(Function() svc.GetDataSet("", "TestSetKillGrade", New Object() {}))
        Assert.Contains("expects parameter '@KillNumber', which was not supplied", exMissing.Message)
    End Sub

    ''' <summary>
    ''' Creates insert, update and delete procedures whose parameters are named after the PALLET
    ''' columns, then seeds two UDS- pallets and reads them back. AcceptChanges marks the read rows
    ''' unchanged, so only the three edits that follow are pending: one changed quantity, one
    ''' deleted row and one added row. Each procedure then has exactly one row to handle.
    ''' </summary>
    Private Shared Function PalletsThroughTheProcedures(svc As PCSWebServices) As DataSet
        Assert.True(svc.ExecuteSQLStatement("CREATE PROCEDURE TestInsertPallet @fldPalletProductCode varchar(15), @fldPalletQuantity int AS INSERT INTO PALLET (fldPalletProductCode, fldPalletQuantity) VALUES (@fldPalletProductCode, @fldPalletQuantity)"))
        Assert.True(svc.ExecuteSQLStatement("CREATE PROCEDURE TestUpdatePallet @fldPalletID int, @fldPalletProductCode varchar(15), @fldPalletQuantity int AS UPDATE PALLET SET fldPalletProductCode = @fldPalletProductCode, fldPalletQuantity = @fldPalletQuantity WHERE fldPalletID = @fldPalletID"))
        Assert.True(svc.ExecuteSQLStatement("CREATE PROCEDURE TestDeletePallet @fldPalletID int AS DELETE FROM PALLET WHERE fldPalletID = @fldPalletID"))
        RunSql("DELETE FROM PALLET WHERE fldPalletProductCode LIKE 'UDS-%'")
        RunSql("INSERT INTO PALLET (fldPalletProductCode, fldPalletQuantity) VALUES ('UDS-CHANGE', 1)")
        RunSql("INSERT INTO PALLET (fldPalletProductCode, fldPalletQuantity) VALUES ('UDS-DELETE', 2)")
        Dim dsPallets As DataSet = svc.GetDataSet2("SELECT fldPalletID, fldPalletProductCode, fldPalletQuantity FROM PALLET WHERE fldPalletProductCode LIKE 'UDS-%' ORDER BY fldPalletID")
        dsPallets.AcceptChanges()
        Dim dtPallets As DataTable = dsPallets.Tables(0)
        dtPallets.Rows(0)("fldPalletQuantity") = 11
        dtPallets.Rows(1).Delete()
        ' The added row's ID of 0 is ignored by the insert procedure, which takes no ID.
        dtPallets.Rows.Add(0, "UDS-NEW", 3)
        Return dsPallets
    End Function

    ''' <summary>
    ''' Lists each remaining UDS- pallet as code=quantity in ID order, so the new pallet comes last.
    ''' </summary>
    Private Shared Function SavedPallets(svc As PCSWebServices) As String()
        Dim dsAfter As DataSet = svc.GetDataSet2("SELECT fldPalletProductCode, fldPalletQuantity FROM PALLET WHERE fldPalletProductCode LIKE 'UDS-%' ORDER BY fldPalletID")
        Return dsAfter.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0) & "=" & r(1))).ToArray()
    End Function

    <Fact>
    Public Sub UpdateDataSetInsertsChangesAndDeletesRowsThroughTheProcedures()
        Dim svc = NewService()
        Dim dsPallets As DataSet = PalletsThroughTheProcedures(svc)
        ' The final 0 selects the first table by index. The expected result shows UDS-DELETE
        ' removed, UDS-CHANGE updated and UDS-NEW inserted.
        Assert.True(svc.UpdateDataSet("", "TestInsertPallet", "TestDeletePallet", "TestUpdatePallet", dsPallets, 0))
        Assert.Equal({"UDS-CHANGE=11", "UDS-NEW=3"}, SavedPallets(svc))
    End Sub

    <Fact>
    Public Sub UpdateDataSetFindsTheTableByName()
        Dim svc = NewService()
        Dim dsPallets As DataSet = PalletsThroughTheProcedures(svc)
        dsPallets.Tables(0).TableName = "Pallets"
        ' Here the same table is chosen by its name instead of by index.
        Assert.True(svc.UpdateDataSet("", "TestInsertPallet", "TestDeletePallet", "TestUpdatePallet", dsPallets, "Pallets"))
        Assert.Equal({"UDS-CHANGE=11", "UDS-NEW=3"}, SavedPallets(svc))
    End Sub

    <Fact>
    Public Sub BoningRoomCartonIsSavedWithTheExpiryFromItsProduct()
        RunSql("DELETE FROM PRODUCTEXPIRY WHERE fldProductCode = 'CTN-TEST'")
        ' The product's best-before offset of 21 days is where the carton's expiry comes from.
        RunSql("INSERT INTO PRODUCTEXPIRY (fldProductCode, fldProductFresh, fldPackageCode, fldProductBestBeforeOffset) VALUES ('CTN-TEST', 1, 'VAC', 21)")
        ' Returns the new transaction ID. The weight is passed as a Single and the piece count as
        ' 6.
        Dim lngID As Long = NewService().InsertBoningRoomTransactionLimited("CTN-TEST", 9300000000123, "YG", True, "VAC", 6, 27.25F, False, True, 7)
        Assert.True(lngID > 0)
        Dim dsRow As DataSet = NewService().GetDataSet2("SELECT fldProductCode, fldTransactionNetWeight, fldTransactionDateTime, fldTransactionExpiryDate, fldTransactionPieces FROM [TRANSACTION] WHERE fldTransactionID = " & lngID)
        Dim drRow As DataRow = dsRow.Tables(0).Rows(0)
        Assert.Equal("CTN-TEST", drRow("fldProductCode"))
        Assert.Equal(27.25D, CDec(drRow("fldTransactionNetWeight")))
        Assert.Equal(6, drRow("fldTransactionPieces"))
        ' The expiry is the stored transaction time plus the 21-day offset from PRODUCTEXPIRY.
        Assert.Equal(CDate(drRow("fldTransactionDateTime")).AddDays(21), drRow("fldTransactionExpiryDate"))
    End Sub

End Class
