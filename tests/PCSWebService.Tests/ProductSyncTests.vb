Imports System.IO

''' <summary>
''' Products sent by the head office, inserted or updated by PLU in database SMS.
''' </summary>
Public Class ProductSyncTests

    ''' <summary>
    ''' Builds a Products table in the column layout the sync methods read, with one row per PLU
    ''' given. Every row carries the same lookup texts (SyncType, SyncPack and the rest), so a table
    ''' with several PLUs names each lookup value more than once.
    ''' </summary>
    Private Shared Function ProductTable(ParamArray astrPLUs As String()) As DataTable
        Dim dtProducts As New DataTable("Products")
        For Each strColumn In {"ProductPLUCode", "ProductDescription", "ProductAccountingCode", "ProductTypeOrder", "ProductCustomText1", "ProductCustomText2", "ProductCustomText3", "ProductCustomText4", "ProductCustomText5",
                               "ProductCustomerCode", "ProductBrandName", "ProductReplacementCode1", "ProductReplacementCode2", "ProductType", "ProductPackaging", "CompanyTypeDesc", "ProductGroupDescription", "CyhperType", "SpecieDescription"}
            dtProducts.Columns.Add(strColumn, GetType(String))
        Next
        ' Concat gives 33 decimal columns: the three named ones, then PriceLvl1 to PriceLvl30 from
        ' Enumerable.Range(1, 30).
        For Each strColumn In {"ProductPrice", "ProductWeight", "ProductCost"}.Concat(Enumerable.Range(1, 30).Select(Function(i) "PriceLvl" & i))
            dtProducts.Columns.Add(strColumn, GetType(Decimal))
        Next
        For Each strColumn In {"ProductInactive", "ProductWeightBased", "ProductTax", "ProductOrderWarn"}
            dtProducts.Columns.Add(strColumn, GetType(Boolean))
        Next
        dtProducts.Columns.Add("ProductEANBarcode", GetType(Long))
        For intIndex As Integer = 0 To astrPLUs.Length - 1
            Dim drRow As DataRow = dtProducts.NewRow()
            ' Every decimal column starts at 0, so weight and the 30 price levels are never
            ' DBNull; price and cost are overwritten below.
            For Each dcColumn As DataColumn In dtProducts.Columns
                If dcColumn.DataType Is GetType(Decimal) Then drRow(dcColumn) = 0D
            Next
            drRow("ProductPLUCode") = astrPLUs(intIndex)
            drRow("ProductDescription") = "Synced " & astrPLUs(intIndex)
            drRow("ProductAccountingCode") = "ACC1"
            drRow("ProductPrice") = 12.5D
            drRow("ProductCost") = 7.25D
            drRow("ProductInactive") = False
            drRow("ProductWeightBased") = True
            ' Adding the row index gives each row its own barcode, so the second PLU gets the base
            ' value plus 1.
            drRow("ProductEANBarcode") = 9300000000900L + intIndex
            drRow("ProductType") = "SyncType"
            drRow("ProductPackaging") = "SyncPack"
            drRow("CompanyTypeDesc") = "SyncCompany"
            drRow("ProductGroupDescription") = "SyncGroup"
            drRow("CyhperType") = "SyncCypher"
            drRow("SpecieDescription") = "SyncSpecie"
            dtProducts.Rows.Add(drRow)
        Next
        Return dtProducts
    End Function

    ''' <summary>
    ''' Removes what earlier runs left in SMS: products whose PLU starts with SYNC- and each lookup
    ''' value ProductTable writes. The sync then has to create them again. Products are deleted
    ''' before the lookup rows they name.
    ''' </summary>
    Private Shared Sub ClearSyncRows()
        RunSql("DELETE FROM Product WHERE ProductPLUCode LIKE 'SYNC-%'; DELETE FROM ProductType WHERE ProductType = 'SyncType'; DELETE FROM ProductPackaging WHERE ProductPackaging = 'SyncPack'; " &
               "DELETE FROM CompanyType WHERE CompanyTypeDesc = 'SyncCompany'; DELETE FROM ProductGroup WHERE ProductGroupDescription = 'SyncGroup'; DELETE FROM Cypher WHERE CyhperType = 'SyncCypher'; DELETE FROM Specie WHERE SpecieDescription = 'SyncSpecie'", True)
    End Sub

    <Fact>
    Public Sub SyncProductsDataTableInsertsNewPlusAndTheirLookups()
        ClearSyncRows()
        Dim strResult As String = NewService().Sync_Products_DataTable(ProductTable("SYNC-1", "SYNC-2"))
        ' The result holds one status line per input row, separated by tabs, so two PLUs give two
        ' parts.
        Dim astrLines As String() = strResult.Split(vbTab)
        Assert.Equal(2, astrLines.Length)
        ' Only the end of the line is checked: the PLU, four empty fields, then the status text.
        Assert.EndsWith(",SYNC-1,,,,Sync Successfully", astrLines(0))
        Assert.EndsWith(",SYNC-2,,,,Sync Successfully", astrLines(1))
        ' The inner joins return a row only if every lookup row exists and the product's ID
        ' columns point at it. This checks the links as well as the stored texts and price.
        Assert.Equal("Synced SYNC-1|SyncType|SyncPack|SyncCompany|SyncGroup|SyncCypher|SyncSpecie|12.5",
                     RunSql("SELECT ProductDescription || '|' || ProductType || '|' || ProductPackaging || '|' || CompanyTypeDesc || '|' || ProductGroupDescription || '|' || Product.CyhperType || '|' || SpecieDescription || '|' || ProductPrice " &
                            "FROM Product INNER JOIN ProductType ON Product.ProductTypeID = ProductType.ProductTypeID INNER JOIN ProductPackaging ON Product.ProductPackagingID = ProductPackaging.ProductPackagingID " &
                            "INNER JOIN CompanyType ON Product.CompanyTypeID = CompanyType.CompanyTypeID INNER JOIN ProductGroup ON Product.ProductGroupID = ProductGroup.ProductGroupID " &
                            "INNER JOIN Cypher ON Product.CyhperType = Cypher.CyhperType INNER JOIN Specie ON Product.SpecieCode = Specie.SpecieCode WHERE ProductPLUCode = 'SYNC-1'", True))
        ' Each lookup value is added once, however many products name it.
        Assert.Equal(1L, CLng(RunSql("SELECT COUNT(*) FROM ProductType WHERE ProductType = 'SyncType'", True)))
    End Sub

    <Fact>
    Public Sub SyncProductsDatasetUpdatesAKnownPlu()
        ClearSyncRows()
        Dim svc = NewService()
        ' The first sync inserts SYNC-3 with the same service instance that later runs the dataset
        ' sync.
        svc.Sync_Products_DataTable(ProductTable("SYNC-3"))
        ' The ID is kept to prove that the second sync updates this row in place rather than
        ' adding a new one.
        Dim lngID As Long = CLng(RunSql("SELECT ProductID FROM Product WHERE ProductPLUCode = 'SYNC-3'", True))
        Dim dtChanged As DataTable = ProductTable("SYNC-3", "SYNC-4")
        dtChanged.Rows(0)("ProductDescription") = "Renamed"
        dtChanged.Rows(0)("ProductPrice") = 13.75D
        ' With its PLU set to DBNull, the second row has no key to match or insert by.
        dtChanged.Rows(1)("ProductPLUCode") = DBNull.Value
        ' Sync_Products_Dataset takes a DataSet, so the table is wrapped in one.
        Dim dsChanged As New DataSet()
        dsChanged.Tables.Add(dtChanged)
        ' Each row's status line is also appended to C:\Web Service Log\PCSWS_Log.txt, which on
        ' Mono is under the working directory, where test.sh makes its folder.
        Dim strStatusLog As String = Path.Combine(Environment.CurrentDirectory, "C:", "Web Service Log", "PCSWS_Log.txt")
        ' Deleting the log first leaves only this call's lines in it, so the file can be compared
        ' line for line with the result.
        File.Delete(strStatusLog)
        ' A server whose culture writes decimals with a comma stores the same price.
        Dim ciCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Dim astrLines As String()
        Try
            astrLines = svc.Sync_Products_Dataset(dsChanged).Split(vbTab)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = ciCulture
        End Try
        Assert.Equal(astrLines, File.ReadAllLines(strStatusLog))
        Assert.EndsWith(",SYNC-3,,,,Sync Successfully", astrLines(0))
        ' A row without a PLU is reported, with the error text, and not stored.
        Assert.Contains(",,,,", astrLines(1))
        Assert.DoesNotContain("Sync Successfully", astrLines(1))
        ' The new description and price sit under the ID read before, so SYNC-3 was updated, not
        ' re-inserted.
        Assert.Equal("Renamed|13.75|" & lngID, RunSql("SELECT ProductDescription || '|' || ProductPrice || '|' || ProductID FROM Product WHERE ProductPLUCode = 'SYNC-3'", True))
        ' One SYNC- product remains: the row without a PLU added nothing.
        Assert.Equal(1L, CLng(RunSql("SELECT COUNT(*) FROM Product WHERE ProductPLUCode LIKE 'SYNC-%'", True)))
    End Sub

End Class
