''' <summary>
''' Carcass look-ups over the SQL Server stand-in, on kills the tests insert.
''' </summary>
Public Class CarcassTests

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
        Assert.False(svc.CheckCarcassExists(4199))
    End Sub

    <Fact>
    Public Sub GetCarcassWeightGivesTheSideAskedFor()
        InsertKill(4102)
        Dim svc = NewService()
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
        Assert.Equal("DNA4103,6.50,150,72,60,2B,1,5.61,310.00,320,8.00,11,0,2,,", svc.GetCarcassMSAData(4103))
        Assert.Equal("No Lot MSA Data !!!", svc.GetCarcassMSAData(4199))
        ' A null measurement among the first thirteen fails the whole answer.
        RunSql("UPDATE [KILL] SET fldMSAOSS = NULL WHERE fldKillNumber = 4103")
        Assert.Null(svc.GetCarcassMSAData(4103))
    End Sub

End Class
