''' <summary>
''' NLIS exception checks, the download agent's lot tables and the direct SQL methods.
''' </summary>
Public Class NlisDownloadAndSqlTests

    ''' <summary>
    ''' Deletes any earlier exception row for the tag before inserting, so reruns leave exactly one
    ''' row per RFID. The INSERT has no column list, so its values follow the table's column order:
    ''' RFID, status code, program.
    ''' </summary>
    Private Shared Sub ListTag(strRFID As String, strStatus As String, strProgram As String)
        RunSql("DELETE FROM NLISExceptions WHERE fldNLISExceptionRFID = '" & strRFID & "'")
        RunSql("INSERT INTO NLISExceptions VALUES ('" & strRFID & "', '" & strStatus & "', '" & strProgram & "')")
    End Sub

    ''' <summary>
    ''' Joins five KNOCKINGBOX columns with '|' so that a whole recorded row can be checked in one
    ''' string comparison. CStr reads the single value that RunSql returns for the row of that RFID.
    ''' </summary>
    Private Shared Function KnockingBoxRow(strRFID As String) As String
        Return CStr(RunSql("SELECT fldKnockingBoxSex || '|' || fldKnockingBoxDentition || '|' || fldKnockingBoxEarTag || '|' || fldNLISException || '|' || fldNLISTestingAction FROM KNOCKINGBOX WHERE fldKnockingBoxRFID = '" & strRFID & "'"))
    End Function

    <Fact>
    Public Sub CheckNLISExceptionsGivesTheTestingRuleOfAListedTag()
        ' The listed RFID contains a space, and the lookup below must pass exactly the same text
        ' to find it.
        ListTag("982 000111", "EU", "RES")
        ' Clears earlier EU rules so the single rule inserted next is the one the service finds.
        RunSql("DELETE FROM NLISTesting WHERE fldNLISTestingstatusCode = 'EU'")
        RunSql("INSERT INTO NLISTesting VALUES ('EU', 'RES', 'Hold', 'Sample kidney fat')")
        Dim dsRule As DataSet = NewService().CheckNLISExceptions("982 000111")
        ' The first two columns of the first row hold the action and the instructions of the
        ' matching rule.
        Assert.Equal("Hold|Sample kidney fat", dsRule.Tables(0).Rows(0)(0) & "|" & dsRule.Tables(0).Rows(0)(1))
        ' An unlisted tag still gives a DataSet with a table; that table simply has no rows.
        Assert.Equal(0, NewService().CheckNLISExceptions("982 999999").Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub CheckNLISExceptionsKnockingBoxRecordsEveryAnimal()
        ' The second tag is listed under code XX, for which no NLISTesting row is inserted, so it
        ' shows a listed tag whose code has no testing rule.
        ListTag("982000222", "PI", "OB")
        ListTag("982000333", "XX", "NONE")
        RunSql("DELETE FROM NLISTesting WHERE fldNLISTestingstatusCode = 'PI'")
        RunSql("INSERT INTO NLISTesting VALUES ('PI', 'OB', 'Retain', 'Call the vet')")
        ' Removes the rows of every tag used below, so each call writes a fresh KNOCKINGBOX row
        ' and KnockingBoxRow reads only that row.
        RunSql("DELETE FROM KNOCKINGBOX WHERE fldKnockingBoxRFID LIKE '982000%'")
        Dim svc = NewService()
        ' For a listed tag with a rule, the call returns the action and the instructions. It also
        ' stores the sex, dentition and ear tag it was given, the exception flag as 1 and the
        ' action.
        Assert.Equal({"Retain", "Call the vet"}, svc.CheckNLISExceptionsKnockingBox("982000222", "982 000 222", "F", 4, "T1", ""))
        Assert.Equal("F|4|T1|1|Retain", KnockingBoxRow("982000222"))
        ' Listed but without a matching rule, both returned values are N/A, and N/A is stored as
        ' the action while the flag is still 1.
        Assert.Equal({"N/A", "N/A"}, svc.CheckNLISExceptionsKnockingBox("982000333", "982000333", "M", 2, "T2", ""))
        Assert.Equal("M|2|T2|1|N/A", KnockingBoxRow("982000333"))
        ' An unlisted tag returns Nothing and stores the flag as 0, with a single space as the
        ' testing action; the row string therefore ends in "| ".
        Assert.Null(svc.CheckNLISExceptionsKnockingBox("982000444", "982000444", "M", 0, "T3", "clean"))
        Assert.Equal("M|0|T3|0| ", KnockingBoxRow("982000444"))
        ' A listed tag is recorded as one without its stored RFID, with a null code, or with a
        ' rule that has no instructions.
        Assert.Equal({"Retain", "Call the vet"}, svc.CheckNLISExceptionsKnockingBox("982000222", Nothing, "F", 4, "T4", ""))
        ' Lists a tag with a NULL status code, which then behaves like a listed tag without a
        ' rule.
        RunSql("DELETE FROM NLISExceptions WHERE fldNLISExceptionRFID = '982000555'; INSERT INTO NLISExceptions VALUES ('982000555', NULL, 'OB')")
        Assert.Equal({"N/A", "N/A"}, svc.CheckNLISExceptionsKnockingBox("982000555", "982000555", "M", 2, "T5", ""))
        Assert.Equal("M|2|T5|1|N/A", KnockingBoxRow("982000555"))
        ListTag("982000666", "PN", "OB")
        RunSql("DELETE FROM NLISTesting WHERE fldNLISTestingstatusCode = 'PN'; INSERT INTO NLISTesting VALUES ('PN', 'OB', 'Retain', NULL)")
        ' NULL instructions come back as an empty string, while the action is still returned and
        ' stored.
        Assert.Equal({"Retain", ""}, svc.CheckNLISExceptionsKnockingBox("982000666", "982000666", "M", 2, "T6", ""))
        Assert.Equal("M|2|T6|1|Retain", KnockingBoxRow("982000666"))
    End Sub

    <Fact>
    Public Sub DownloadTablesLotInformationGivesTheLotsOfOneDay()
        ' Removes the lots of the tested day and the producer and processor IDs before recreating
        ' them, so the download sees only this test's rows.
        RunSql("DELETE FROM LOT WHERE fldDate = '2026-05-04'")
        RunSql("DELETE FROM PRODUCER WHERE fldProducerID IN (501, 502)")
        RunSql("DELETE FROM PROCESSOR WHERE fldProcessorID = 601")
        RunSql("INSERT INTO PRODUCER (fldProducerID) VALUES (501), (502)")
        RunSql("INSERT INTO PROCESSOR (fldProcessorID) VALUES (601)")
        ' SCOPE_IDENTITY in the same batch returns the identity of the lot just inserted; the kill
        ' rows below use it to refer to that lot.
        Dim lngLot As Long = CLng(RunSql("INSERT INTO LOT (fldLotNumber, fldDate, fldProcessorID, fldProducerID) VALUES (91, '2026-05-04', 601, 501); SELECT SCOPE_IDENTITY()"))
        ' A second lot on the following day, with producer 502, must not appear in the download.
        RunSql("INSERT INTO LOT (fldLotNumber, fldDate, fldProcessorID, fldProducerID) VALUES (92, '2026-05-05', 601, 502)")
        RunSql("DELETE FROM [KILL] WHERE fldKillNumber IN (4401, 4402)")
        ' Kill 4402 uses lngLot + 1, taking it to be the identity of the next-day lot inserted
        ' just above.
        RunSql("INSERT INTO [KILL] (fldKillNumber, fldLotID) VALUES (4401, " & lngLot & "), (4402, " & lngLot + 1 & ")")

        Dim dsDownload As DataSet = NewService().DownloadTablesLotInformation(#5/4/2026#)

        ' Only lot 91 belongs to the requested day, so lot 92 is filtered out.
        Assert.Equal({91L}, dsDownload.Tables("LOT").Rows.Cast(Of DataRow).Select(Function(r) CLng(r("fldLotNumber"))).ToArray())
        ' Only the kill of that lot is returned, and 4402 is left out.
        Assert.Equal({4401L}, dsDownload.Tables("KILL").Rows.Cast(Of DataRow).Select(Function(r) CLng(r("fldKillNumber"))).ToArray())
        Assert.Equal({601L}, dsDownload.Tables("PROCESSOR").Rows.Cast(Of DataRow).Select(Function(r) CLng(r("fldProcessorID"))).ToArray())
        ' Producer 502 belongs only to the next-day lot, so only 501 is returned.
        Assert.Equal({501L}, dsDownload.Tables("PRODUCER").Rows.Cast(Of DataRow).Select(Function(r) CLng(r("fldProducerID"))).ToArray())
        ' OPERATOR and PRICING are only checked to exist in the DataSet, with no test of their
        ' rows.
        Assert.NotNull(dsDownload.Tables("OPERATOR"))
        Assert.NotNull(dsDownload.Tables("PRICING"))
    End Sub

    <Fact>
    Public Sub DirectSqlRunsOnEachDatabase()
        Dim svc = NewService()
        ' ExecuteSQLStatement reports success as True and runs on the database that holds
        ' CUSTOMER.
        Assert.True(svc.ExecuteSQLStatement("INSERT INTO CUSTOMER (fldCustomerName) VALUES ('Direct PCS')"))
        Assert.Equal(1, svc.GetDataSet2("SELECT * FROM CUSTOMER WHERE fldCustomerName = 'Direct PCS'").Tables(0).Rows.Count)
        ' The SMS variants use the other database, which holds State.
        Assert.True(svc.ExecuteSQLStatementSMS("INSERT INTO State (StateName) VALUES ('Direct SMS')"))
        Assert.Equal(1, svc.GetDataSetSMS("SELECT * FROM State WHERE StateName = 'Direct SMS'").Tables(0).Rows.Count)
        ' A failing statement gives False instead of throwing.
        Assert.False(svc.ExecuteSQLStatement("INSERT INTO NoSuchTable VALUES (1)"))
        ' CUSTOMER is absent from the SMS database, so this insert fails there, showing the two
        ' methods reach different databases.
        Assert.False(svc.ExecuteSQLStatementSMS("INSERT INTO CUSTOMER (fldCustomerName) VALUES ('PCS only')"))
    End Sub

End Class
