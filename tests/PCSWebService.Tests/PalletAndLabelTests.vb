Imports System.IO
Imports System.Threading

''' <summary>
''' Pallets, and labels printed through the BarTender stand-in (stubs/bartender), which the
''' service starts through WScript.Shell and which logs its command line.
''' </summary>
Public Class PalletAndLabelTests

    ''' <summary>
    ''' Inserts a carton into [TRANSACTION] and links it to the pallet through PalletDetails, which
    ''' is where CalcPalletTotals finds the pallet's cartons. Returns the new transaction ID.
    ''' </summary>
    Private Shared Function CartonOnPallet(lngPallet As Long, strProduct As String, decWeight As Decimal, strExpiry As String) As Long
        Dim lngCarton As Long = CLng(RunSql("INSERT INTO [TRANSACTION] (fldProductCode, fldTransactionNetWeight, fldTransactionExpiryDate) VALUES ('" & strProduct & "', " & decWeight & ", '" & strExpiry & "'); SELECT SCOPE_IDENTITY()"))
        RunSql("INSERT INTO PalletDetails (fldPalletID, fldTransactionID) VALUES (" & lngPallet & ", " & lngCarton & ")")
        Return lngCarton
    End Function

    ''' <summary>
    ''' Returns the product code, quantity, weight and used-by columns of the pallet, joined with
    ''' '|'.
    ''' </summary>
    Private Shared Function PalletRow(lngPallet As Long) As String
        Return CStr(RunSql("SELECT fldPalletProductCode || '|' || fldPalletQuantity || '|' || fldPalletWeight || '|' || fldPalletUsedBy FROM PALLET WHERE fldPalletID = " & lngPallet))
    End Function

    <Fact>
    Public Sub InsertNewPalletGivesTheNewID()
        ' The weight is passed as a Single. The service stores state 0 and the operator code given
        ' as the last argument.
        Dim lngPallet As Long = NewService().InsertNewPallet("PAL-TEST", 3, 42.5F, 9)
        Assert.Equal("PAL-TEST|3|42.5|0|9", RunSql("SELECT fldPalletProductCode || '|' || fldPalletQuantity || '|' || fldPalletWeight || '|' || fldPalletState || '|' || fldOperatorCode FROM PALLET WHERE fldPalletID = " & lngPallet))
    End Sub

    <Fact>
    Public Sub CalcPalletTotalsSumsItsCartons()
        Dim svc = NewService()
        ' An empty pallet is created first, so that all its totals come from the cartons added
        ' afterwards.
        Dim lngOne As Long = svc.InsertNewPallet("", 0, 0, 1)
        CartonOnPallet(lngOne, "RUMP", 20.5D, "2026-04-10 14:30:00")
        CartonOnPallet(lngOne, "RUMP", 19.25D, "2026-04-08 09:15:00")
        Assert.True(svc.CalcPalletTotals(lngOne))
        ' Two cartons of one product give quantity 2 and weight 20.5+19.25 = 39.75. The used-by is
        ' the earlier of the two expiry values.
        Assert.Equal("RUMP|2|39.75|2026-04-08 09:15:00.000", PalletRow(lngOne))

        Dim lngMixed As Long = svc.InsertNewPallet("", 0, 0, 1)
        CartonOnPallet(lngMixed, "RUMP", 20D, "2026-04-10 14:30:00")
        CartonOnPallet(lngMixed, "BRISKET", 15.5D, "2026-04-09 16:45:00")
        CartonOnPallet(lngMixed, "BRISKET", 15D, "2026-04-12 08:00:00")
        Assert.True(svc.CalcPalletTotals(lngMixed))
        ' Cartons of different products give the code PALLET-MIX. The weight is 20+15.5+15 = 50.5,
        ' and the used-by is again the earliest expiry among the cartons.
        Assert.Equal("PALLET-MIX|3|50.5|2026-04-09 16:45:00.000", PalletRow(lngMixed))
    End Sub

    ''' <summary>
    ''' Runs a print with a new log path for each call, so a log from an earlier print can never
    ''' satisfy the wait. The environment variable tells the program where to write its command
    ''' line, and ServerBartenderPath points the service at the stubs folder five levels above the
    ''' test binaries. It polls up to 100 × 50 ms, about 5 s. The extra 50 ms sleep gives the writer
    ''' time to finish. If no log ever appears, ReadAllText throws and the test fails.
    ''' </summary>
    Private Shared Function PrintLog(fnPrint As Action) As String
        Dim strLog As String = Path.Combine(Path.GetTempPath(), "bartender-" & Guid.NewGuid().ToString("N") & ".log")
        Environment.SetEnvironmentVariable("BARTENDER_PRINT_LOG", strLog)
        SetConfig("ServerBartenderPath", Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "bartender")))
        fnPrint()
        ' BarTender is started without waiting for it.
        For intTry As Integer = 1 To 100
            If File.Exists(strLog) Then Exit For
            Thread.Sleep(50)
        Next
        Thread.Sleep(50)
        Return File.ReadAllText(strLog).TrimEnd()
    End Function

    <Fact>
    Public Sub LabelsArePrintedWithTheFileQuantityAndPromptFromConfig()
        Dim svc = NewService()
        SetConfig("DefaultPalletLabel", "/labels/pallet.btw")
        SetConfig("DefaultPalletLabelQTY", "2")
        SetConfig("DefaultPalletLabelParameterName", "PalletID")
        SetConfig("DefaultBatchLabel", "/labels/batch.btw")
        SetConfig("DefaultBatchLabelQTY", "1")
        SetConfig("DefaultBatchLabelParameterName", "BatchID")
        SetConfig("DefaultCustomerLabel", "/labels/customer.btw")
        SetConfig("DefaultCustomerLabelQTY", "4")
        SetConfig("DefaultCustomerLabelParameterName", "CustomerID")
        ' The command line is /F= with the label file, then /P /S /MAX, then /C= with the
        ' configured copies and /? with the parameter name and the ID.
        Assert.Equal("/F=/labels/pallet.btw /P /S /MAX /C=2 /?PalletID=123", PrintLog(Sub() Assert.True(svc.PrintPalletLabel(123))))
        Assert.Equal("/F=/labels/batch.btw /P /S /MAX /C=1 /?BatchID=45", PrintLog(Sub() Assert.True(svc.PrintBatchLabel(45))))
        Assert.Equal("/F=/labels/customer.btw /P /S /MAX /C=4 /?CustomerID=6", PrintLog(Sub() Assert.True(svc.PrintCustomerLabel(6))))
    End Sub

    <Fact>
    Public Sub SMSPrintCustomerOrderDetailsWritesTheLabelDataAndPrints()
        ' The service writes the label data to its fixed Windows path, which Mono (MONO_IOMAP)
        ' takes as a path under the current directory, where test.sh makes its folder.
        Dim strFolder As String = Path.Combine(Environment.CurrentDirectory, "c:", "program files", "valtatia pty ltd", "plant control system")
        ' The State, Suburb, Company and contact rows supply the address lines and the contact
        ' name of the label.
        Dim lngState As Long = CLng(RunSql("INSERT INTO State (StateName) VALUES ('QLD'); SELECT SCOPE_IDENTITY()", True))
        Dim lngSuburb As Long = CLng(RunSql("INSERT INTO Suburb (SuburbName, SuburbPostcode) VALUES ('Toowoomba', '4350'); SELECT SCOPE_IDENTITY()", True))
        Dim lngCompany As Long = CLng(RunSql("INSERT INTO Company (CompanyName, CompanyAddress, StateID, SuburbID) VALUES ('Downs Butchery', '1 Main St', " & lngState & ", " & lngSuburb & "); SELECT SCOPE_IDENTITY()", True))
        RunSql("INSERT INTO CompanyContact (CompanyID, CompanyContactFirstName, CompanyContactLastName) VALUES (" & lngCompany & ", 'Ann', 'Lee')", True)
        Dim lngOrder As Long = CLng(RunSql("INSERT INTO Orders (CompanyID, OrderInstructions) VALUES (" & lngCompany & ", 'Leave at door'); SELECT SCOPE_IDENTITY()", True))
        ' This print passes only the fixed label file and /P. The quantity goes into the data file
        ' instead.
        Assert.Equal("/F=c:\program files\valtatia pty ltd\plant control system\LabelCustomer.btw /P", PrintLog(Sub() NewService().SMSPrintCustomerOrderDetails(lngOrder, 2)))
        ' The data file holds a quoted header and one row. Address2 joins suburb, state and
        ' postcode, and Contact joins the first and last names. Every value in the row is followed
        ' by ", ", including the last, before the CRLF.
        Assert.Equal("""Company"",""Address1"",""Address2"",""Contact"",""Note"",""QTY"",""OrderID""" & vbCrLf &
                     """Downs Butchery"", ""1 Main St"", ""Toowoomba QLD 4350"", ""Ann Lee"", ""Leave at door"", ""2"", """ & lngOrder & """, " & vbCrLf,
                     File.ReadAllText(Path.Combine(strFolder, "LabelCustomer.txt")))
        ' An order that cannot be read prints nothing, rather than the last order's labels.
        Dim strLog As String = Path.Combine(Path.GetTempPath(), "bartender-" & Guid.NewGuid().ToString("N") & ".log")
        Environment.SetEnvironmentVariable("BARTENDER_PRINT_LOG", strLog)
        ' The order ID plus 1000 is taken as an ID with no order behind it.
        NewService().SMSPrintCustomerOrderDetails(lngOrder + 1000, 2)
        ' Printing starts without waiting, so the test pauses 500 ms before checking that no log
        ' was written.
        Thread.Sleep(500)
        Assert.False(File.Exists(strLog))
    End Sub

End Class
