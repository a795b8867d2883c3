' Takes a batch of product rows, either as the first table of a DataSet or as a DataTable, and
' inserts or updates each row in the Product table. All rows share one open SQL Server connection.
' For each row, ProductTransaction looks up the product by PLU and resolves type, packaging,
' company type, group, cypher type and species to stored keys, calling the matching insert routine
' when a group, cypher type or species is not found. It then runs one INSERT or UPDATE. Each row
' yields a comma-separated status line, and the web methods join these lines with tabs into the
' returned string.
#Region "Imports"
Imports System.Web.Services
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports Valtatia.Logging

#End Region

Partial Public Class PCSWebServices
    Inherits System.Web.Services.WebService
#Region "Products Synchronisation"


#Region "WebService for Products Synchronisation"

    ''' <summary>
    ''' Processes only the rows of the DataSet's first table; any further tables are ignored, and an
    ''' empty first table returns an empty string. Unlike the DataTable variant, it also writes each
    ''' row's status line to the log file before appending it.
    ''' </summary>
    <WebMethod(description:="Sync Products By Dataset Batch.")> _
    Public Function Sync_Products_Dataset(ByVal dsProducts As DataSet) As String
        Dim connection As SqlConnection
        Dim tmpResult As String
        Dim Result As String = ""
        ' Logged before the connection is created, so the call is recorded even when connecting
        ' fails.
        LogAccess("Sync_Products_Dataset")
        Try
            ' One connection serves the whole batch and every helper, so lookups and writes for
            ' all rows run on it one after another. No transaction encloses them, so rows written
            ' earlier stay written when a later row fails.
            connection = New SqlConnection(My.Settings.ConnectionStringSMS)
            connection.Open()
            ' A DataSet with no tables makes Tables(0) throw; the Catch below logs and rethrows
            ' it.
            For Each row As DataRow In dsProducts.Tables(0).Rows

                ' ProductTransaction catches its own errors and returns an error line instead, so
                ' one bad row does not end the loop.
                tmpResult = ProductTransaction(connection, row)

                WriteLogFile(tmpResult)

                ' The empty check decides whether a tab separator is needed: rows A and B give
                ' lineA, a tab, then lineB. Status lines are never empty, because each starts with
                ' the current time.
                If Result = "" Then
                    Result = tmpResult
                Else
                    ' The result holds one status line per row, in row order, joined by tabs. An
                    ' exception that escapes the loop reaches the caller.
                    Result = Result & vbTab & tmpResult

                End If
            Next

        Catch ex As Exception
            ' Throw without an argument keeps the original stack trace; the partly built Result is
            ' discarded.
            LogException(ex, "Sync_Products_Dataset")
            Throw
        Finally
            ' Runs after the loop ends and also after an exception is rethrown, so the batch
            ' connection is released in both cases.
            connection.Close()
            connection.Dispose()
        End Try
        Return Result

    End Function

    ''' <summary>
    ''' Same per-row flow as Sync_Products_Dataset, but the status lines are only returned, not
    ''' written to the log file; an empty table returns an empty string.
    ''' </summary>
    <WebMethod(description:="Sync Products By Data Row.")> _
    Public Function Sync_Products_DataTable(ByVal dt As DataTable) As String
        Dim connection As SqlConnection
        Dim tmpResult As String
        Dim Result As String = ""
        LogAccess("Sync_Products_DataTable")

        Try
            connection = New SqlConnection(My.Settings.ConnectionStringSMS)
            connection.Open()

            For Each row As DataRow In dt.Rows


                ' Errors inside the row are turned into an error line by ProductTransaction, so
                ' the loop continues with the next row.
                tmpResult = ProductTransaction(connection, row)

                ' Joins the lines with tabs, as in the DataSet variant.
                If Result = "" Then
                    Result = tmpResult
                Else
                    Result = Result & vbTab & tmpResult

                End If

            Next



        Catch ex As Exception
            ' Logged under this method's name and rethrown unchanged.
            LogException(ex, "Sync_Products_DataTable")
            Throw
        Finally
            ' Releases the shared connection whether the loop finished or an exception is on its
            ' way out.
            connection.Close()
            connection.Dispose()
        End Try
        Return Result

    End Function
#End Region


#End Region
#Region "Support Routines"
    ''' <summary>
    ''' Get Product Group ID By product Group Name. If Group Name is not found, insert into DB and return new Product Group Code
    ''' </summary>
    ''' <param name="strProductGroupDescription">Product Group Name</param>
    ''' <returns>Product Group ID of the found or newly inserted Product Group; a failed lookup or insert throws</returns>
    Private Function GetProductGroupID(ByVal SQLConnection As SqlConnection, ByVal strProductGroupDescription As String) As Long
        Dim strSQL As String
        ' -1 marks no match, and any ID read from the reader replaces it.
        Dim ProductGroupID As Long = -1
        Try
            ' With LIKE, a % or _ inside the description acts as a wildcard, and matching follows
            ' the column's collation.
            strSQL = "SELECT ProductGroupID FROM ProductGroup WHERE (ProductGroupDescription LIKE @ProductGroupDescription)"
            Dim dtSQLData As SqlDataReader = SqlHelper.ExecuteReader(SQLConnection, CommandType.Text, strSQL, New SqlParameter("@ProductGroupDescription", strProductGroupDescription))
            ' If several groups match, the loop keeps the last ID read.
            While dtSQLData.Read
                ProductGroupID = dtSQLData(0)
            End While
            ' The reader is closed before the insert can run, because a SqlConnection allows only
            ' one open reader unless multiple active result sets are enabled.
            dtSQLData.Close()
            If ProductGroupID = -1 Then
                ' Reached only when no row matched; the ID returned by ProductGroup_Insert becomes
                ' the result.
                ProductGroupID = ProductGroup_Insert(SQLConnection, strProductGroupDescription, False)
            End If
        Catch ex As Exception
            ' Logged here and again by ProductTransaction, which catches the rethrown exception
            ' and turns it into the row's error line.
            LogException(ex, "GetProductGroupID")
            ' The row then fails rather than being stored with no valid group.
            Throw
        End Try
        Return ProductGroupID

    End Function

#End Region

#Region " Insert Cypher "
    ''' <summary>
    ''' Insert Cypher, add a row into Cypher Table
    ''' </summary>
    Private Sub Cypher_Insert(ByVal scConnection As SqlConnection, ByVal strCypherType As String)
        Try
            Dim strSQL As String
            ' Only the type text is written, and no key is read back, since GetCypherType returns
            ' the text itself.
            strSQL = "INSERT INTO [Cypher] ([CyhperType]) VALUES (@CyhperType)"
            SqlHelper.ExecuteNonQuery(scConnection, CommandType.Text, strSQL, New SqlParameter("@CyhperType", strCypherType))
        Catch ex As Exception
            ' Rethrown so GetCypherType, and in turn ProductTransaction, see the failure.
            LogException(ex, "Cypher_Insert")
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Get Cypher Type By Cypher Type. If Cypher Type is not found, insert into DB and return new Cypher Type
    ''' </summary>
    ''' <param name="strCypherType">Cypher Type</param>
    ''' <returns>Cypher Type as passed in; if it is not found it is inserted first</returns>
    Private Function GetCypherType(ByVal SQLConnection As SqlConnection, ByVal strCypherType As String) As String
        Dim strSQL As String
        ' *** marks that no row was found. tmpCypherType only detects a match, and its value is
        ' never returned.
        Dim tmpCypherType As String = "***"
        Try
            ' LIKE matching applies here as in the group lookup, so wildcard characters in the
            ' type text widen the match.
            strSQL = "SELECT CyhperType FROM Cypher WHERE (CyhperType LIKE @CyhperType)"
            Dim dtSQLData As SqlDataReader = SqlHelper.ExecuteReader(SQLConnection, CommandType.Text, strSQL, New SqlParameter("@CyhperType", strCypherType))
            While dtSQLData.Read
                tmpCypherType = dtSQLData(0)
            End While
            ' Closed before Cypher_Insert runs a second command on the same connection.
            dtSQLData.Close()
            If tmpCypherType = "***" Then
                ' A failed insert throws, so no product is stored with a cypher type that does
                ' not exist.
                Cypher_Insert(SQLConnection, strCypherType)

            End If
        Catch ex As Exception
            LogException(ex, "GetCypherType")
            Throw
        End Try
        ' Returns the argument rather than the stored spelling, so the product row receives the
        ' text as sent, even when LIKE matched a stored value written differently.
        Return strCypherType
    End Function

#End Region

#Region " Insert Specie "
    ''' <summary>
    ''' Insert Specie, add a row into Specie Table
    ''' </summary>
    ''' <param name="strSpecieDescription">Specie Description</param>
    ''' <param name="blnSpecieActive">Specie is flaged as active</param>
    ''' <returns>Specie Code</returns>
    Private Function Specie_Insert(ByVal scConnection As SqlConnection, ByVal strSpecieDescription As String, ByVal blnSpecieActive As Boolean) As Short
        Try
            Dim strSQL As String
            ' The active flag is put into the command text as 1 or 0. In Visual Basic, CInt(True)
            ' is -1 and Math.Abs turns it into 1, while False gives 0.
            strSQL = "INSERT INTO [Specie] ([SpecieDescription], [SpecieActive]) VALUES (@SpecieDescription, " & Math.Abs(CInt(blnSpecieActive)) & ")"
            SqlHelper.ExecuteNonQuery(scConnection, CommandType.Text, strSQL, New SqlParameter("@SpecieDescription", strSpecieDescription))

            'Get ID end
            strSQL = "SELECT @@Identity"
            ' @@Identity returns the last identity value generated on this connection, read right
            ' after the insert. CShort throws OverflowException for values above 32767, and that
            ' exception is logged and rethrown.
            Return CShort(SqlHelper.ExecuteScalar(scConnection, CommandType.Text, strSQL))
        Catch ex As Exception
            ' A logged failure is thrown on, so no product is stored with species code 0.
            LogException(ex, "Specie_Insert")
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Get Specie Code By Specie Description. If Specie Description is not found, insert into DB and return new Specie Code
    ''' </summary>
    ''' <param name="strSpecieDescription">Specie Description</param>
    ''' <returns>Specie Code of the found or newly inserted Specie; a failed lookup or insert throws</returns>
    Private Function GetSpecieCode(ByVal SQLConnection As SqlConnection, ByVal strSpecieDescription As String) As Long
        Dim strSQL As String
        ' -1 marks no match; the Short returned by Specie_Insert widens to Long without loss.
        Dim tmpSpecieID As Long = -1
        Try
            strSQL = "SELECT SpecieCode FROM Specie WHERE (SpecieDescription LIKE @SpecieDescription)"
            Dim dtSQLData As SqlDataReader = SqlHelper.ExecuteReader(SQLConnection, CommandType.Text, strSQL, New SqlParameter("@SpecieDescription", strSpecieDescription))
            ' With several matching species, the last code read wins.
            While dtSQLData.Read
                tmpSpecieID = dtSQLData(0)
            End While
            ' Closed so that Specie_Insert can run its commands on the same connection.
            dtSQLData.Close()
            If tmpSpecieID = -1 Then
                ' New species are always created active.
                tmpSpecieID = Specie_Insert(SQLConnection, strSpecieDescription, True)
            End If
        Catch ex As Exception
            LogException(ex, "GetSpecieCode")
            Throw
        End Try
        ' ProductTransaction narrows this with CShort, so a stored code above 32767 makes that row
        ' fail with an overflow.
        Return tmpSpecieID

    End Function
#End Region
#Region " Product Insert/Update "
    ''' <summary>
    ''' Insert or update a Product into system
    ''' </summary>
    ''' <returns>Show ok if transaction is successful or show error</returns>
    Private Function ProductTransaction(ByVal SQLConnection As SqlConnection, ByVal drData As DataRow) As String
        ' Success returns the current time, the PLU, four commas and Sync Successfully when
        ' exactly one row is affected, or Sync Failed otherwise. Any exception instead returns the
        ' time, the PLU, two commas, the SQL text, a comma and the message. These three locals sit
        ' outside the Try so the Catch can use them.
        Dim ErrorMess As String
        Dim strProductPLU As String
        Dim strSQLCommand As String

        Try

            ' The -1 default selects the INSERT branch below, and any other value becomes the key
            ' in the UPDATE's WHERE clause.
            Dim ProductID As Long = -1
            Dim strProductPLUCode As String
            Dim strProductDescription As String
            Dim intProductTypeID As Integer
            Dim intProductPackagingID As Integer
            Dim curProductPrice As Decimal
            Dim curPriceLvl1 As Decimal
            Dim curPriceLvl2 As Decimal
            Dim curPriceLvl3 As Decimal
            Dim curPriceLvl4 As Decimal
            Dim curPriceLvl5 As Decimal
            Dim curPriceLvl6 As Decimal
            Dim curPriceLvl7 As Decimal
            Dim curPriceLvl8 As Decimal
            Dim curPriceLvl9 As Decimal
            Dim curPriceLvl10 As Decimal
            Dim curPriceLvl11 As Decimal
            Dim curPriceLvl12 As Decimal
            Dim curPriceLvl13 As Decimal
            Dim curPriceLvl14 As Decimal
            Dim curPriceLvl15 As Decimal
            Dim curPriceLvl16 As Decimal
            Dim curPriceLvl17 As Decimal
            Dim curPriceLvl18 As Decimal
            Dim curPriceLvl19 As Decimal
            Dim curPriceLvl20 As Decimal
            Dim blnProductInactive As Boolean
            Dim blnProductWeightBased As Boolean
            Dim lngProductEANBarcode As Long
            Dim spICompanyTypeID As Int16
            Dim strCypherType As String

            Dim tmpAccountingCode As String
            Dim chkProductTax As Boolean
            Dim spIProductLocationID As Integer
            Dim spIProductWeight As Decimal
            Dim strProductTypeOrder As String = ""
            Dim spIProductAreaID As Integer
            Dim spISpecieCode As Int16
            Dim spIProductGroupID As Integer
            Dim spIProductCost As Decimal
            Dim spIProductCustomText2 As String
            Dim spIProductCustomText1 As String
            Dim spIProductCustomerCode As String
            Dim chkProductOrderWarn As Boolean
            Dim strProductBrandName As String
            Dim spIPriceLvl30 As Decimal
            Dim spIPriceLvl29 As Decimal
            Dim spIPriceLvl28 As Decimal
            Dim spIPriceLvl27 As Decimal
            Dim spIPriceLvl26 As Decimal
            Dim spIPriceLvl25 As Decimal
            Dim spIPriceLvl24 As Decimal
            Dim spIPriceLvl23 As Decimal
            Dim spIPriceLvl22 As Decimal
            Dim spIPriceLvl21 As Decimal
            Dim spIProductCustomText5 As String
            Dim spIProductCustomText4 As String
            Dim spIProductCustomText3 As String
            Dim spIProductReplacementCode2 As String
            Dim spIProductReplacementCode1 As String

            ' The PLU is read first so the existing product can be found before anything else is
            ' resolved.
            strProductPLUCode = drData("ProductPLUCode")
            'If the PLU does not exist in the system (-1), add it
            ProductID = GetIDByProductCode(SQLConnection, strProductPLUCode)
            ' Assigned only after the lookup succeeds, so if the lookup throws, the error line
            ' carries an empty PLU.
            strProductPLU = drData("ProductPLUCode")


            ' Through ProductAccountingCode, the columns are read without a DBNull check. A null
            ' in any of them fails the implicit conversion, and the Catch turns that into this
            ' row's error line.
            strProductDescription = drData("ProductDescription")
            curProductPrice = drData("ProductPrice")
            curPriceLvl1 = drData("PriceLvl1")
            curPriceLvl2 = drData("PriceLvl2")
            curPriceLvl3 = drData("PriceLvl3")
            curPriceLvl4 = drData("PriceLvl4")
            curPriceLvl5 = drData("PriceLvl5")
            curPriceLvl6 = drData("PriceLvl6")
            curPriceLvl7 = drData("PriceLvl7")
            curPriceLvl8 = drData("PriceLvl8")
            curPriceLvl9 = drData("PriceLvl9")
            curPriceLvl10 = drData("PriceLvl10")
            curPriceLvl11 = drData("PriceLvl11")
            curPriceLvl12 = drData("PriceLvl12")
            curPriceLvl13 = drData("PriceLvl13")
            curPriceLvl14 = drData("PriceLvl14")
            curPriceLvl15 = drData("PriceLvl15")
            curPriceLvl16 = drData("PriceLvl16")
            curPriceLvl17 = drData("PriceLvl17")
            curPriceLvl18 = drData("PriceLvl18")
            curPriceLvl19 = drData("PriceLvl19")
            curPriceLvl20 = drData("PriceLvl20")
            blnProductInactive = drData("ProductInactive")
            blnProductWeightBased = drData("ProductWeightBased")
            lngProductEANBarcode = drData("ProductEANBarcode")
            tmpAccountingCode = CStr(drData("ProductAccountingCode"))
            ' From here on the columns are optional: DBNull becomes False, Decimal.Zero or an
            ' empty string, so the stored value is that default rather than NULL.
            chkProductTax = If(drData("ProductTax") Is DBNull.Value, False, CBool(drData("ProductTax")))
            spIProductWeight = If(drData("ProductWeight") Is DBNull.Value, Decimal.Zero, CDec(drData("ProductWeight")))
            strProductTypeOrder = If(drData("ProductTypeOrder") Is DBNull.Value, "", CStr(drData("ProductTypeOrder")))
            spIProductCost = If(drData("ProductCost") Is DBNull.Value, Decimal.Zero, CDec(drData("ProductCost")))
            spIProductCustomText2 = If(drData("ProductCustomText2") Is DBNull.Value, "", CStr(drData("ProductCustomText2")))
            spIProductCustomText1 = If(drData("ProductCustomText1") Is DBNull.Value, "", CStr(drData("ProductCustomText1")))
            spIProductCustomerCode = If(drData("ProductCustomerCode") Is DBNull.Value, "", CStr(drData("ProductCustomerCode")))
            chkProductOrderWarn = If(drData("ProductOrderWarn") Is DBNull.Value, False, CBool(drData("ProductOrderWarn")))
            strProductBrandName = If(drData("ProductBrandName") Is DBNull.Value, "", CStr(drData("ProductBrandName")))
            ' Price levels 21 to 30 are optional, while levels 1 to 20 above are required.
            spIPriceLvl30 = If(drData("PriceLvl30") Is DBNull.Value, Decimal.Zero, CDec(drData("PriceLvl30")))
            spIPriceLvl29 = If(drData("PriceLvl29") Is DBNull.Value, Decimal.Zero, CDec(drData("PriceLvl29")))
            spIPriceLvl28 = If(drData("PriceLvl28") Is DBNull.Value, Decimal.Zero, CDec(drData("PriceLvl28")))
            spIPriceLvl27 = If(drData("PriceLvl27") Is DBNull.Value, Decimal.Zero, CDec(drData("PriceLvl27")))
            spIPriceLvl26 = If(drData("PriceLvl26") Is DBNull.Value, Decimal.Zero, CDec(drData("PriceLvl26")))
            spIPriceLvl25 = If(drData("PriceLvl25") Is DBNull.Value, Decimal.Zero, CDec(drData("PriceLvl25")))
            spIPriceLvl24 = If(drData("PriceLvl24") Is DBNull.Value, Decimal.Zero, CDec(drData("PriceLvl24")))
            spIPriceLvl23 = If(drData("PriceLvl23") Is DBNull.Value, Decimal.Zero, CDec(drData("PriceLvl23")))
            spIPriceLvl22 = If(drData("PriceLvl22") Is DBNull.Value, Decimal.Zero, CDec(drData("PriceLvl22")))
            spIPriceLvl21 = If(drData("PriceLvl21") Is DBNull.Value, Decimal.Zero, CDec(drData("PriceLvl21")))
            spIProductCustomText5 = If(drData("ProductCustomText5") Is DBNull.Value, "", CStr(drData("ProductCustomText5")))
            spIProductCustomText4 = If(drData("ProductCustomText4") Is DBNull.Value, "", CStr(drData("ProductCustomText4")))
            spIProductCustomText3 = If(drData("ProductCustomText3") Is DBNull.Value, "", CStr(drData("ProductCustomText3")))
            spIProductReplacementCode2 = If(drData("ProductReplacementCode2") Is DBNull.Value, "", CStr(drData("ProductReplacementCode2")))
            spIProductReplacementCode1 = If(drData("ProductReplacementCode1") Is DBNull.Value, "", CStr(drData("ProductReplacementCode1")))
            ' ProductType and ProductPackaging are passed to their lookups as raw column values,
            ' with no DBNull check here.
            intProductTypeID = GetProductTypeID(SQLConnection, drData("ProductType"))
            intProductPackagingID = GetProductPackagingID(SQLConnection, drData("ProductPackaging"))
            ' A null company type description is looked up as N/A. CShort throws for results
            ' outside the Int16 range, which fails the row.
            spICompanyTypeID = If(drData("CompanyTypeDesc") Is DBNull.Value, CShort(GetProductCompanyTypeID(SQLConnection, "N/A")), CShort(GetProductCompanyTypeID(SQLConnection, CType(drData("CompanyTypeDesc"), String))))
            ' Location and area are always 0 on insert. The UPDATE does not set them, so existing
            ' products keep their stored values.
            spIProductLocationID = 0
            spIProductAreaID = 0
            ' Null group descriptions are also mapped to "N/A". A failed lookup fails the row.
            spIProductGroupID = If(drData("ProductGroupDescription") Is DBNull.Value, CInt(GetProductGroupID(SQLConnection, "N/A")), CInt(GetProductGroupID(SQLConnection, CType(drData("ProductGroupDescription"), String))))
            ' Resolved before the product is written, so the CyhperType stored on the product
            ' already has a row in Cypher.
            strCypherType = GetCypherType(SQLConnection, drData("CyhperType"))
            ' A null species is looked up as N/A. Groups, cypher types and species created by
            ' these lookups stay in the database even if the product write below fails.
            spISpecieCode = If(drData("SpecieDescription") Is DBNull.Value, CShort(GetSpecieCode(SQLConnection, "N/A")), CShort(GetSpecieCode(SQLConnection, CType(drData("SpecieDescription"), String))))

            ' Text values and the decimal prices, weight and cost go in as parameters, so no
            ' culture's decimal separator reaches the command text. IDs and flags are written
            ' directly into the command text.
            Dim sqlParameters As SqlParameter() = { _
                New SqlParameter("@ProductPLUCode", strProductPLU), _
                New SqlParameter("@ProductDescription", strProductDescription), _
                New SqlParameter("@CyhperType", strCypherType), _
                New SqlParameter("@ProductAccountingCode", tmpAccountingCode), _
                New SqlParameter("@ProductTypeOrder", strProductTypeOrder), _
                New SqlParameter("@ProductCustomText2", spIProductCustomText2), _
                New SqlParameter("@ProductCustomText1", spIProductCustomText1), _
                New SqlParameter("@ProductCustomerCode", spIProductCustomerCode), _
                New SqlParameter("@ProductBrandName", strProductBrandName), _
                New SqlParameter("@ProductCustomText5", spIProductCustomText5), _
                New SqlParameter("@ProductCustomText4", spIProductCustomText4), _
                New SqlParameter("@ProductCustomText3", spIProductCustomText3), _
                New SqlParameter("@ProductReplacementCode2", spIProductReplacementCode2), _
                New SqlParameter("@ProductReplacementCode1", spIProductReplacementCode1), _
                New SqlParameter("@ProductPrice", curProductPrice), _
                New SqlParameter("@PriceLvl1", curPriceLvl1), _
                New SqlParameter("@PriceLvl2", curPriceLvl2), _
                New SqlParameter("@PriceLvl3", curPriceLvl3), _
                New SqlParameter("@PriceLvl4", curPriceLvl4), _
                New SqlParameter("@PriceLvl5", curPriceLvl5), _
                New SqlParameter("@PriceLvl6", curPriceLvl6), _
                New SqlParameter("@PriceLvl7", curPriceLvl7), _
                New SqlParameter("@PriceLvl8", curPriceLvl8), _
                New SqlParameter("@PriceLvl9", curPriceLvl9), _
                New SqlParameter("@PriceLvl10", curPriceLvl10), _
                New SqlParameter("@PriceLvl11", curPriceLvl11), _
                New SqlParameter("@PriceLvl12", curPriceLvl12), _
                New SqlParameter("@PriceLvl13", curPriceLvl13), _
                New SqlParameter("@PriceLvl14", curPriceLvl14), _
                New SqlParameter("@PriceLvl15", curPriceLvl15), _
                New SqlParameter("@PriceLvl16", curPriceLvl16), _
                New SqlParameter("@PriceLvl17", curPriceLvl17), _
                New SqlParameter("@PriceLvl18", curPriceLvl18), _
                New SqlParameter("@PriceLvl19", curPriceLvl19), _
                New SqlParameter("@PriceLvl20", curPriceLvl20), _
                New SqlParameter("@ProductWeight", spIProductWeight), _
                New SqlParameter("@ProductCost", spIProductCost), _
                New SqlParameter("@PriceLvl21", spIPriceLvl21), _
                New SqlParameter("@PriceLvl22", spIPriceLvl22), _
                New SqlParameter("@PriceLvl23", spIPriceLvl23), _
                New SqlParameter("@PriceLvl24", spIPriceLvl24), _
                New SqlParameter("@PriceLvl25", spIPriceLvl25), _
                New SqlParameter("@PriceLvl26", spIPriceLvl26), _
                New SqlParameter("@PriceLvl27", spIPriceLvl27), _
                New SqlParameter("@PriceLvl28", spIPriceLvl28), _
                New SqlParameter("@PriceLvl29", spIPriceLvl29), _
                New SqlParameter("@PriceLvl30", spIPriceLvl30)}

            ' INSERT when the PLU was not found; otherwise UPDATE of the single ProductID found
            ' for it.
            If ProductID = -1 Then

                ' The column list and the VALUES list are matched by position, so both must keep
                ' the same order. For example, ProductInactive True is written as 1 in the 26th
                ' place.
                strSQLCommand = "INSERT INTO Product (ProductPLUCode, ProductTypeID, ProductDescription, ProductPackagingID, ProductPrice, " & _
                    "PriceLvl1, PriceLvl2, PriceLvl3, PriceLvl4, PriceLvl5, PriceLvl6, PriceLvl7, PriceLvl8, PriceLvl9, PriceLvl10, " & _
                    "PriceLvl11, PriceLvl12, PriceLvl13, PriceLvl14, PriceLvl15, PriceLvl16, PriceLvl17, PriceLvl18, PriceLvl19, PriceLvl20, " & _
                    "ProductInactive, ProductWeightBased, ProductEANBarcode, CompanyTypeID, CyhperType, ProductAccountingCode, ProductTax, ProductLocationID, " & _
                    "ProductWeight, ProductTypeOrder, ProductAreaID, SpecieCode, ProductGroupID, ProductCost, ProductCustomText2, ProductCustomText1, " & _
                    "ProductCustomerCode, ProductOrderWarn,  ProductBrandName,   PriceLvl30, PriceLvl29, PriceLvl28, PriceLvl27, PriceLvl26, " & _
                    "PriceLvl25, PriceLvl24, PriceLvl23, PriceLvl22, PriceLvl21, ProductCustomText5, ProductCustomText4, ProductCustomText3, " & _
                    "ProductReplacementCode2, ProductReplacementCode1) VALUES " & _
                    "(@ProductPLUCode, " & intProductTypeID & ", @ProductDescription, " & _
                    intProductPackagingID & ", @ProductPrice, " & _
                    "@PriceLvl1, @PriceLvl2, @PriceLvl3, " & _
                    "@PriceLvl4, @PriceLvl5, @PriceLvl6, " & _
                    "@PriceLvl7, @PriceLvl8, @PriceLvl9, " & _
                    "@PriceLvl10, @PriceLvl11, @PriceLvl12, " & _
                    "@PriceLvl13, @PriceLvl14, @PriceLvl15, " & _
                    "@PriceLvl16, @PriceLvl17, @PriceLvl18, " & _
                    "@PriceLvl19, @PriceLvl20, " & _
                    Math.Abs(CInt(blnProductInactive)) & ", " & Math.Abs(CInt(blnProductWeightBased)) & ", " & lngProductEANBarcode & ", " & _
                    spICompanyTypeID & ", @CyhperType, @ProductAccountingCode, " & Math.Abs(CInt(chkProductTax)) & ", " & spIProductLocationID & ", " & _
                    "@ProductWeight, @ProductTypeOrder, " & spIProductAreaID & ", " & spISpecieCode & ", " & spIProductGroupID & ", " & _
                    "@ProductCost, @ProductCustomText2, @ProductCustomText1, " & _
                    "@ProductCustomerCode, " & Math.Abs(CInt(chkProductOrderWarn)) & ", @ProductBrandName, " & _
                    "@PriceLvl30, " & _
                    "@PriceLvl29, " & _
                    "@PriceLvl28, " & _
                    "@PriceLvl27, " & _
                    "@PriceLvl26, " & _
                    "@PriceLvl25, " & _
                    "@PriceLvl24, " & _
                    "@PriceLvl23, " & _
                    "@PriceLvl22, " & _
                    "@PriceLvl21, " & _
                    "@ProductCustomText5, " & _
                    "@ProductCustomText4, " & _
                    "@ProductCustomText3, " & _
                    "@ProductReplacementCode2, " & _
                    "@ProductReplacementCode1)"

            Else

                ' Unlike the INSERT, this does not set ProductInactive, ProductLocationID,
                ' ProductAreaID or ProductOrderWarn, so existing products keep their stored values
                ' for these columns.
                strSQLCommand = "UPDATE Product SET " & _
                    "ProductPLUCode = @ProductPLUCode, " & _
                    "ProductTypeID = " & intProductTypeID & ", " & _
                    "ProductDescription = @ProductDescription, " & _
                    "ProductPackagingID = " & intProductPackagingID & ", " & _
                    "ProductPrice = @ProductPrice, " & _
                    "PriceLvl1 = @PriceLvl1, " & _
                    "PriceLvl2 = @PriceLvl2, " & _
                    "PriceLvl3 = @PriceLvl3, " & _
                    "PriceLvl4 = @PriceLvl4, " & _
                    "PriceLvl5 = @PriceLvl5, " & _
                    "PriceLvl6 = @PriceLvl6, " & _
                    "PriceLvl7 = @PriceLvl7, " & _
                    "PriceLvl8 = @PriceLvl8, " & _
                    "PriceLvl9 = @PriceLvl9, " & _
                    "PriceLvl10 = @PriceLvl10, " & _
                    "PriceLvl11 = @PriceLvl11, " & _
                    "PriceLvl12 = @PriceLvl12, " & _
                    "PriceLvl13 = @PriceLvl13, " & _
                    "PriceLvl14 = @PriceLvl14, " & _
                    "PriceLvl15 = @PriceLvl15, " & _
                    "PriceLvl16 = @PriceLvl16, " & _
                    "PriceLvl17 = @PriceLvl17, " & _
                    "PriceLvl18 = @PriceLvl18, " & _
                    "PriceLvl19 = @PriceLvl19, " & _
                    "PriceLvl20 = @PriceLvl20, " & _
                    "ProductWeightBased = " & Math.Abs(CInt(blnProductWeightBased)) & ", " & _
                    "ProductEANBarcode = " & lngProductEANBarcode & ", " & _
                    "CyhperType = @CyhperType, " & _
                    "CompanyTypeID = " & spICompanyTypeID & ", " & _
                    "ProductAccountingCode = @ProductAccountingCode, " & _
                    "ProductTax = " & Math.Abs(CInt(chkProductTax)) & ", " & _
                    "ProductWeight = @ProductWeight, " & _
                    "ProductTypeOrder = @ProductTypeOrder, " & _
                    "SpecieCode = " & spISpecieCode & ", " & _
                    "ProductGroupID = " & spIProductGroupID & ", " & _
                    "ProductCost = @ProductCost, " & _
                    "ProductCustomText2 = @ProductCustomText2, " & _
                    "ProductCustomText1 = @ProductCustomText1, " & _
                    "ProductCustomerCode = @ProductCustomerCode, " & _
                    "ProductBrandName = @ProductBrandName, " & _
                    "PriceLvl21 = @PriceLvl21, " & _
                    "PriceLvl22 = @PriceLvl22, " & _
                    "PriceLvl23 = @PriceLvl23, " & _
                    "PriceLvl24 = @PriceLvl24, " & _
                    "PriceLvl25 = @PriceLvl25, " & _
                    "PriceLvl26 = @PriceLvl26, " & _
                    "PriceLvl27 = @PriceLvl27, " & _
                    "PriceLvl28 = @PriceLvl28, " & _
                    "PriceLvl29 = @PriceLvl29, " & _
                    "PriceLvl30 = @PriceLvl30, " & _
                    "ProductCustomText5 = @ProductCustomText5, " & _
                    "ProductCustomText4 = @ProductCustomText4, " & _
                    "ProductCustomText3 = @ProductCustomText3, " & _
                    "ProductReplacementCode2 = @ProductReplacementCode2, " & _
                    "ProductReplacementCode1 = @ProductReplacementCode1 " & _
                    "WHERE(ProductID = " & ProductID & ")"

            End If


            ' ExecuteNonQuery returns the affected row count. Any count other than 1, such as 0
            ' when no row has that ProductID, is reported as Sync Failed rather than thrown.
            If SqlHelper.ExecuteNonQuery(SQLConnection, CommandType.Text, strSQLCommand, sqlParameters) = 1 Then
                ' For PLU P100 this gives the current time, then ,P100,,,,Sync Successfully. The
                ' time's format follows the server's culture.
                Return Now & "," & strProductPLU & ",,,," & "Sync Successfully"
            Else
                Return Now & "," & strProductPLU & ",,,," & "Sync Failed"
            End If

        Catch ex As Exception
            ' Logged here and returned rather than rethrown, so the calling web method carries on
            ' with the next row.
            LogException(ex, "ProductTransaction")

            ' A PLU or command text that was never set shows as an empty field, because Visual
            ' Basic concatenation treats Nothing as an empty string. For example, a lookup failure
            ' before the command is built gives the time, then ,P100,,, and the message.
            ErrorMess = Now & "," & strProductPLU & ",," & strSQLCommand & "," & ex.Message

            Return ErrorMess

        End Try

    End Function
#End Region
End Class
