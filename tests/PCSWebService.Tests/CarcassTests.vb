''' <summary>
''' Carcass look-ups over the SQL Server stand-in, on kills the tests insert.
''' </summary>
Public Class CarcassTests

    ''' <summary>
    ''' The kill is deleted first, so reruns on the shared database don't collide. strMore is
    ''' "columns|values": the part before the pipe is appended to the column list and the part after
    ''' it to the values. For example, ", fldLotID|, 57" adds column fldLotID with value 57, so both
    ''' parts must start with a comma.
    ''' </summary>
    Private Shared Sub InsertKill(lngKill As Long, Optional strMore As String = "")
        RunSql("DELETE FROM [KILL] WHERE fldKillNumber = " & lngKill)
        RunSql("INSERT INTO [KILL] (fldKillNumber, fldKillDate, fldKillWeight, fldKillRightSideWeight, fldKillLeftSideWeight, fldMSADNABarcode, fldMSALoinTemp, fldMSAOSS, fldMSAEMA, fldMSAHumpHeight, " &
            "fldMSAMeatColour, fldMSAFatColour, fldMSAPHU, fldMSAAUSMB, fldMSAMB, fldMSARibFat, fldMSARib, fldMSAGradeCode" & strMore.Split("|"c)(0) & ") " &
            "VALUES (" & lngKill & ", '2026-03-02 09:30:00', 250.5, 126.25, 124.25, 'DNA" & lngKill & "', 6.5, 150, 72, 60, '2B', 1, 5.61, 310, 320, 8, 11, 0" & If(strMore = "", "", strMore.Split("|"c)(1)) & ")")
    End Sub

    <Fact>
    Public Sub CheckCarcassExistsFindsOnlyInsertedKills()
        InsertKill(4101)
        Dim svc = NewService()
        Assert.True(svc.CheckCarcassExists(4101))
        ' 4199 is never inserted in any test, so it stands for a missing kill.
        Assert.False(svc.CheckCarcassExists(4199))
    End Sub

    <Fact>
    Public Sub GetCarcassWeightGivesTheSideAskedFor()
        InsertKill(4102)
        Dim svc = NewService()
        ' The side is matched regardless of case. An empty side gives the total weight, while an
        ' unknown side or a missing kill gives 0.
        Assert.Equal(250.5F, svc.GetCarcassWeight(4102, ""))
        Assert.Equal(126.25F, svc.GetCarcassWeight(4102, "Right"))
        Assert.Equal(124.25F, svc.GetCarcassWeight(4102, "LEFT"))
        Assert.Equal(0F, svc.GetCarcassWeight(4102, "middle"))
        Assert.Equal(0F, svc.GetCarcassWeight(4199, ""))
    End Sub

    <Fact>
    Public Sub GetCarcassMSADataJoinsTheMeasurementsWithCommas()
        InsertKill(4103, ", fldMSAHidePullerDamage|, 2")
        Dim svc = NewService()
        ' Sixteen fields in column order: some decimals print with two places (6.50, 310.00,
        ' 8.00). The inserted hide-puller damage 2 is the fourteenth field, and the last two
        ' fields are empty.
        Assert.Equal("DNA4103,6.50,150,72,60,2B,1,5.61,310.00,320,8.00,11,0,2,,", svc.GetCarcassMSAData(4103))
        Assert.Equal("No Lot MSA Data !!!", svc.GetCarcassMSAData(4199))
        ' A null measurement among the first thirteen fails the whole answer.
        RunSql("UPDATE [KILL] SET fldMSAOSS = NULL WHERE fldKillNumber = 4103")
        Assert.Null(svc.GetCarcassMSAData(4103))
    End Sub

    Private Shared Function InsertLot(intLotNumber As Integer) As Long
        RunSql("DELETE FROM LOT WHERE fldLotNumber = " & intLotNumber)
        ' The batch ends with SELECT SCOPE_IDENTITY(), so RunSql returns the new lot's id.
        Return CLng(RunSql("INSERT INTO LOT (fldLotNumber, fldDate, fldMSABreedPerc, fldMSAHGPStatus, fldMSARinseFlush, fldMSAMilkFedVealer, fldMSAHungMethod, fldMSASaleyard) " &
                           "VALUES (" & intLotNumber & ", '2026-03-02', 25, 1, 0, 0, 'TX', 1); SELECT SCOPE_IDENTITY()"))
    End Function

    <Fact>
    Public Sub LotLookUpsFollowTheKillToItsLot()
        Dim lngLot As Long = InsertLot(88)
        InsertKill(4104, ", fldLotID|, " & lngLot)
        InsertKill(4105)
        Dim svc = NewService()
        Assert.Equal(lngLot, svc.GetLotIDFromKillNumber(4104))
        ' Kill 4105 has no lot, which gives 0 here and an empty string from the next look-up.
        Assert.Equal(0L, svc.GetLotIDFromKillNumber(4105))
        ' The lot date '2026-03-02' is expected back as day/month/year.
        Assert.Equal(lngLot & ",88,02/03/2026", svc.GetLotIDNoDateFromKillNumber(4104))
        Assert.Equal("", svc.GetLotIDNoDateFromKillNumber(4105))
        ' The bit columns come back as True/False, in the order they were inserted.
        Assert.Equal("25,True,False,False,TX,True", svc.GetLotMSAData(lngLot))
        Assert.Equal("No Carcass MSA Data !!!", svc.GetLotMSAData(-1))
        Assert.False(svc.VerifyLotData(4104))
    End Sub

    <Fact>
    Public Sub GetGradedCountCountsTheKillDaysGradedCarcasses()
        ' Every kill on 2 March is removed, so only this test's kills are counted.
        RunSql("DELETE FROM [KILL] WHERE fldKillDate BETWEEN '2026-03-02' AND '2026-03-02 23:59:59'")
        InsertKill(4106, ", fldMSABoningGroup|, '03'")
        InsertKill(4107, ", fldMSABoningGroup|, '0'")
        InsertKill(4108, ", fldMSABoningGroup|, '05'")
        RunSql("UPDATE [KILL] SET fldKillDate = '2026-03-01 09:00' WHERE fldKillNumber = 4108")
        ' Only 4106 and 4107 remain on 4107's kill day, because 4108 was moved to 1 March. Of
        ' those two, only 4106's group '03' is expected to count; the group '0' is not.
        Assert.Equal("1", NewService().GetGradedCount(4107))
    End Sub

    <Fact>
    Public Sub GetPiecesFromTransactionIDReadsTheCarton()
        Dim lngID As Long = CLng(RunSql("INSERT INTO [TRANSACTION] (fldProductCode, fldTransactionPieces) VALUES ('PCS-TEST', 12); SELECT SCOPE_IDENTITY()"))
        Dim svc = NewService()
        Assert.Equal(12, svc.GetPiecesFromTransactionID(lngID))
        ' The id 1000 past the new row is assumed absent, so the test expects 0.
        Assert.Equal(0, svc.GetPiecesFromTransactionID(lngID + 1000))
    End Sub

    <Fact>
    Public Sub SavingMSADataWritesKillAndLot()
        RunSql("DELETE FROM OPERATOR WHERE fldOperatorCode = 41")
        RunSql("INSERT INTO OPERATOR (fldOperatorCode, fldOperatorMSAGraderCode) VALUES (41, 'G41')")
        InsertKill(4109)
        Dim lngLot As Long = InsertLot(89)
        Dim svc = NewService()
        ' Operator 41 is expected to turn into its grader code G41 in fldMSAGrader.
        Assert.True(svc.SaveCarcassMSAData(4109, "DNA-S", 6.8F, 160, 75, 65, "3", 2, 5.65F, 330, 340, 9.5F, 12, 0, 1, 0, False, 41))
        ' The saved values read back in argument order, with 330 as "330.00", 9.5 as "9.50" and a
        ' final empty field.
        Assert.Equal("DNA-S,6.80,160,75,65,3,2,5.65,330.00,340,9.50,12,0,1,0,", svc.GetCarcassMSAData(4109))
        Assert.Equal("G41", RunSql("SELECT fldMSAGrader FROM [KILL] WHERE fldKillNumber = 4109"))
        Assert.True(svc.SaveCarcassBoningGroup(4109, "07"))
        Assert.Equal("07", RunSql("SELECT fldMSABoningGroup FROM [KILL] WHERE fldKillNumber = 4109"))
        Assert.True(svc.SaveLotMSAData(lngLot, 50, False, True, True, "AT", False))
        Assert.Equal("50,False,True,True,AT,False", svc.GetLotMSAData(lngLot))
    End Sub

End Class
