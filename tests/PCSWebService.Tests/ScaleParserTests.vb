''' <summary>
''' The packet parsers that GetBoningRoomEntryCarcassWeight picks by BoningEntryScaleType.
''' </summary>
Public Class ScaleParserTests

    ''' <summary>
    ''' Control characters that frame scale packets: start of text, end of text, carriage return and
    ''' line feed.
    ''' </summary>
    Private Shared ReadOnly STX As String = Chr(2)
    Private Shared ReadOnly ETX As String = Chr(3)
    Private Shared ReadOnly CR As String = Chr(13)
    Private Shared ReadOnly LF As String = Chr(10)

    ''' <summary>
    ''' A Sastek frame: STX, the weight 18 characters on, ETX 31 characters on.
    ''' </summary>
    Private Shared Function SastekFrame(strWeight As String) As String
        ' STX sits at index 0, filler at 1 to 17, the weight padded to 7 characters at 18 to 24,
        ' filler at 25 to 30 and ETX at 31.
        Return STX & New String("x"c, 17) & strWeight.PadLeft(7) & New String("y"c, 6) & ETX
    End Function

    <Fact>
    Public Sub ToledoReadsSevenDigitsWithImpliedDecimals()
        Dim svc = NewService()
        ' The first and third parsers read 0012345 with two implied decimals (123.45), the second
        ' with one (1234.5). Each prints three places between N and KG.
        Assert.Equal("N123.450 KG", svc.FindToledoWeight("?" & STX & " 0012345" & CR))
        Assert.Equal("N1234.500 KG", svc.FindToledo2Weight("?" & STX & " 0012345" & CR))
        Assert.Equal("N123.450 KG", svc.FindToledo3Weight("?" & STX & " 0012345" & CR))
        ' Text that is not a number reads as 0, and a negative weight gives no label.
        Assert.Equal("N0.000 KG", svc.FindToledoWeight("?" & STX & " ABCDEFG" & CR))
        Assert.Equal("", svc.FindToledoWeight("?" & STX & " -001234" & CR))
    End Sub

    <Fact>
    Public Sub AndScalesNeedALineFeed()
        Dim svc = NewService()
        ' The label is N, the weight with three decimals, then KG. The same text without the
        ' closing LF gives no label.
        Assert.Equal("N20.000 KG", svc.FindANDWeight("ST,NT, 20.000 kg" & CR & LF))
        Assert.Equal("", svc.FindANDWeight("ST,NT, 20.000 kg" & CR))
        ' The second form carries an explicit plus sign and reads +0.096 as 0.096.
        Assert.Equal("N0.096 KG", svc.FindAND2Weight("ST,N  +0.096 kg" & CR & LF))
        Assert.Equal("", svc.FindAND2Weight("ST,N  +0.096 kg"))
    End Sub

    <Fact>
    Public Sub FixedPositionParsersReadTheirOwnFields()
        Dim svc = NewService()
        ' The ACOM weight sits between Chr(1) and Chr(4). Non-numeric text such as ERR reads as 0.
        Assert.Equal("N12.500 KG", svc.FindACOMWeight(Chr(1) & " 12.500" & Chr(4)))
        Assert.Equal("N0.000 KG", svc.FindACOMWeight(Chr(1) & " ERR   " & Chr(4)))
        ' Each parser reads its own fixed offset, so the spaces after W or WT differ to put 12.500
        ' where that parser looks.
        Assert.Equal("N12.500 KG", svc.FindISHIDAWeight("W  12.500"))
        Assert.Equal("N12.500 KG", svc.FindWDBRN1Weight("W   12.500"))
        Assert.Equal("N12.500 KG", svc.FindWDBRN2Weight("W     12.500"))
        Assert.Equal("N12.500 KG", svc.FindWDBRN3Weight("W     12.500"))
        Assert.Equal("N12.500 KG", svc.FindWDBRN4Weight("WT    12.500"))
        Assert.Equal("N12.500 KG", svc.FindWDBRN5Weight("W   12.500"))
        Assert.Equal("N12.500 KG", svc.FindWDBRN6Weight("W  12.500"))
        Assert.Equal("", svc.FindWDBRN6Weight("W -12.500"))
        ' Avery Berkel returns the number as text, sign included, rather than an N...KG label.
        Assert.Equal("-12.5", svc.FindAveryBerkelWeight(New String(" "c, 25) & "-  12.5"))
    End Sub

    <Fact>
    Public Sub SastekTakesTheFirstWholeFrame()
        Dim svc = NewService()
        ' The weight 12.34 prints with one decimal place.
        Assert.Equal("N12.3 KG", svc.FindSastekWeight(SastekFrame("12.34")))
        ' A broken frame in front is skipped.
        Assert.Equal("N45.6 KG", svc.FindSastekWeight("junk" & STX & "bad" & SastekFrame("45.6")))
        Assert.Equal("", svc.FindSastekWeight("no frame here at all"))
        Assert.Equal("", svc.FindSastekWeight(STX & "short"))
        ' The tare parser skips the broken frame the same way and returns the weight as a Single.
        Assert.Equal(45.6F, svc.FindSastekTareWeight(STX & "bad" & SastekFrame("45.6")))
    End Sub

    <Fact>
    Public Sub TareParsersReturnKilogramsOrZero()
        Dim svc = NewService()
        ' The tare digits 1234 read with one implied decimal, giving 123.4.
        Assert.Equal(123.4F, svc.FindToledoTareWeight("?" & STX & "TARE     " & "  1234" & CR))
        Assert.Equal(0F, svc.FindToledoTareWeight("no start of text"))
        Assert.Equal(12.3F, svc.FindAveryBerkelTareWeight("TARE +   12.3  kg " & vbCrLf))
        Assert.Equal(-12.3F, svc.FindAveryBerkelTareWeight("TARE -   12.3  kg " & vbCrLf))
        ' The marker too near the start leaves no room for the weight.
        Assert.Equal(0F, svc.FindAveryBerkelTareWeight("1.0 kg " & vbCrLf))
        ' A lone start of text with no whole frame after it ends the search.
        Dim strNoFrame As String = STX & New String("x"c, 40)
        ' The parsers run on a task with a 5-second wait. A parser that never returns fails the
        ' test instead of hanging the run.
        Dim tskNoFrame = Threading.Tasks.Task.Run(Function() svc.FindSastekWeight(strNoFrame) & "|" & svc.FindSastekTareWeight(strNoFrame) & "|" & svc.FindToledoTareWeight(strNoFrame))
        Assert.True(tskNoFrame.Wait(5000))
        ' On this input the Sastek weight parser gives N0.0 KG rather than an empty string, while
        ' both tare parsers give 0.
        Assert.Equal("N0.0 KG|0|0", tskNoFrame.Result)
    End Sub

    <Fact>
    Public Sub CustomScaleGivesNoLabelForANegativeOrTooHeavyWeight()
        ' The limit is written to CONFIG. Reloading htAppConfig makes it visible to the service.
        SetConfig("BoningRoomScaleMaxWeight", "100")
        mdlPlantControlSystemMSA.htAppConfig = mdlPlantControlSystemMSA.GetApplicationConfigHashTable()
        Dim svc = NewService()
        ' 95.5 is under the limit of 100 and gets a label. A negative 12.5 or 120.0 over the limit
        ' gets none.
        Assert.Equal("N95.500 KG", svc.FindCustomScaleWeight(CR & LF & "+    95.5 kg" & CR & LF))
        Assert.Equal("", svc.FindCustomScaleWeight(CR & LF & "-    12.5 kg" & CR & LF))
        Assert.Equal("", svc.FindCustomScaleWeight(CR & LF & "+   120.0 kg" & CR & LF))
    End Sub

    <Fact>
    Public Sub CarcassScaleIsRefusedWithoutTheSerialPortLicence()
        ' These settings pick the Toledo parser and a port, so the method gets as far as the
        ' serial port. The serial library refuses to open without a licence, and the method logs
        ' the exception and returns 0.
        SetConfig("BoningEntryScaleType", "TOLEDO")
        SetConfig("BoningEntryCartonScalePort", "COM3")
        SetConfig("BoningEntryCartonScaleBaud", "9600")
        SetConfig("BoningEntryCartonScaleDataBits", "8")
        SetConfig("BoningEntryCartonScaleParity", "None")
        SetConfig("BoningEntryCartonScaleStopBits", "1")
        Assert.Equal(0D, NewService().GetBoningRoomEntryCarcassWeight())
        Assert.Contains("Exception in GetBoningRoomEntryCarcassWeight: System.InvalidOperationException: SerialNET: no valid licence key", LogText())
    End Sub

End Class
