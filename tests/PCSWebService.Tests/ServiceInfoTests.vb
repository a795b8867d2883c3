''' <summary>
''' Checks the service's informational methods and its logging: the text lines About returns,
''' GetDateTime against the test machine's clock, and the four Logging calls. Their entries are
''' searched for in the file LogText reads. A fresh GUID marker in each message lets the assertions
''' find this run's entries in a log that other tests also write to.
''' </summary>
Public Class ServiceInfoTests

    <Fact>
    Public Sub AboutGivesTitleVersionAndDescriptionOfTheAssembly()
        Dim strAbout As String = NewService().About()
        Dim astrLines As String() = strAbout.Split({Environment.NewLine}, StringSplitOptions.None)
        Assert.Equal("PCS Web Service", astrLines(0))
        Assert.Equal("Version " & GetType(PCSWebServices).Assembly.GetName().Version.ToString(), astrLines(1))
        Assert.StartsWith("Plant control system web service", astrLines(4))
        Assert.EndsWith("PCSWebService.dll", astrLines(6))
    End Sub

    <Fact>
    Public Sub GetDateTimeIsTheServerLocalTime()
        Dim dtmBefore As Date = Date.Now
        Dim dtmServer As Date = NewService().GetDateTime()
        ' The server time must fall between local readings taken just before and just after the
        ' call.
        Assert.InRange(dtmServer, dtmBefore, Date.Now)
    End Sub

    <Fact>
    Public Sub LogAccessAndLogExceptionWriteToTheLogFile()
        NewService()
        Dim strMarker As String = Guid.NewGuid().ToString("N")
        Logging.LogAccess("Access" & strMarker)
        Logging.LogException(New InvalidOperationException("Failure" & strMarker), "Caller" & strMarker)
        Logging.LogAuthFailure("Denied" & strMarker)
        Logging.LogDebug("Debug" & strMarker)
        Dim strLog As String = LogText()
        Assert.Contains("WARNING Request ""Denied" & strMarker & """ from 127.0.0.1 was denied", strLog)
        Assert.Contains("DEBUG Debug" & strMarker, strLog)
        Assert.Contains("INFO Request ""Access" & strMarker & """ from 127.0.0.1", strLog)
        Assert.Contains("ERROR Exception in Caller" & strMarker & ": System.InvalidOperationException: Failure" & strMarker, strLog)
    End Sub

End Class
