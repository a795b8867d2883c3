Imports System.Data
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Imports SerialNET
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Text

Partial Public Class PCSWebServices
    Inherits System.Web.Services.WebService

#Region "NLIS Exceptions"

#Region "Check NLIS Exceptions (Knocking Box) - 2022.06.20"

    ''' <summary>
    ''' Web method for the knocking box. It looks up NLIS exception codes by strRFID and records the
    ''' carcass in KNOCKINGBOX either way. It returns the matching testing action and instructions
    ''' as a two-element array. It returns Nothing when the RFID has no exception row or anything
    ''' fails. strRFID drives the lookup, while upRFID is the value stored.
    ''' </summary>
    <WebMethod(Description:="Check RFID Exceptions - Display Action and Instructions")>
    Public Function CheckNLISExceptionsKnockingBox(strRFID As String,
                                                   upRFID As String,
                                                   upSex As String,
                                                   upDentition As Integer,
                                                   upEarTag As String,
                                                   upNote As String) As String()
        ' Access is logged before any database work, so calls that later fail are still recorded.
        Logging.LogAccess("CheckNLISExceptionsKnockingBox")

        Try
            ' Gets {status code, program code} from the first matching NLISExceptions row. Nothing
            ' means no row matched. A database error inside the helper is logged there and also
            ' returns Nothing, so it takes the no-exception branch.
            Dim arr As String() = ExtractExceptionCodes(strRFID)

            If arr Is Nothing Then

                Dim sqlStr As String

                ' In the no-exception row, fldKnockingBoxProcessed and fldNLISException are both
                ' 0, and action and instructions are single spaces. upDentition is an Integer
                ' concatenated into the text, while the strings go through parameters. The
                ' timestamp uses the web server clock with 12-hour "hh" plus an AM/PM marker, e.g.
                ' "02:05:00 PM", parsed by CONVERT style 102.
                sqlStr = "INSERT INTO KNOCKINGBOX " &
                    "(fldKnockingBoxRFID,fldKnockingBoxSex,fldKnockingBoxDentition, " &
                    "fldKnockingBoxEarTag,fldKnockingBoxNotes,fldKnockingBoxProcessed, " &
                    "fldNLISException,fldNLISTestingAction,fldNLISTestingInstructions,fldKnockingBoxDateTime) " &
                    "VALUES " &
                    "(@RFID,@Sex," & upDentition & ",@EarTag,@Note,0,0, ' ', ' ', " &
                    "CONVERT(DATETIME, '" & Format(System.DateTime.Now, "yyyy-MM-dd hh:mm:ss tt") & "', 102))"

                ' Each string argument that is Nothing is replaced by an empty string, so no
                ' parameter is bound to Nothing.
                SqlHelper.ExecuteNonQuery(My.Settings.ConnectionString,
                                          CommandType.Text,
                                          sqlStr,
                                          New SqlParameter("@RFID", If(upRFID, "")),
                                          New SqlParameter("@Sex", If(upSex, "")),
                                          New SqlParameter("@EarTag", If(upEarTag, "")),
                                          New SqlParameter("@Note", If(upNote, "")))

                Return Nothing
            Else
                ' Maps the status and program codes to NLISTesting action and instructions. If
                ' that lookup throws, it returns Nothing, indexing it below raises, and the outer
                ' Catch returns Nothing before any row is inserted.
                Dim arrActionInstruction As String() = ExtractActionAndInstruction(arr(0), arr(1))

                Dim sqlStr As String

                ' In the exception row, fldNLISException is 1 and the looked-up action and
                ' instructions are stored through parameters. fldKnockingBoxProcessed stays 0, as
                ' in the other branch.
                sqlStr = "INSERT INTO KNOCKINGBOX " &
                    "(fldKnockingBoxRFID,fldKnockingBoxSex,fldKnockingBoxDentition, " &
                    "fldKnockingBoxEarTag,fldKnockingBoxNotes,fldKnockingBoxProcessed, " &
                    "fldNLISException,fldNLISTestingAction,fldNLISTestingInstructions,fldKnockingBoxDateTime) " &
                    "VALUES " &
                    "(@RFID,@Sex," & upDentition & ",@EarTag,@Note,0,1, " &
                    "@Action,@Instructions" &
                    ", CONVERT(DATETIME, '" & Format(System.DateTime.Now, "yyyy-MM-dd hh:mm:ss tt") & "', 102))"

                ' Only in this branch are spaces stripped from the stored RFID, e.g. "AB 12" is
                ' stored as "AB12". The no-exception branch stores upRFID as received.
                SqlHelper.ExecuteNonQuery(My.Settings.ConnectionString,
                                          CommandType.Text,
                                          sqlStr,
                                          New SqlParameter("@RFID", If(upRFID, "").Replace(" ", "")),
                                          New SqlParameter("@Sex", If(upSex, "")),
                                          New SqlParameter("@EarTag", If(upEarTag, "")),
                                          New SqlParameter("@Note", If(upNote, "")),
                                          New SqlParameter("@Action", If(arrActionInstruction(0), "")),
                                          New SqlParameter("@Instructions", If(arrActionInstruction(1), "")))

                ' Returns the same pair that was stored, including the "N/A" pair when no testing
                ' rule matched, so the display matches the database.
                Return arrActionInstruction
            End If
        Catch ex As Exception
            ' Any failure, including the insert itself, is logged and returned as Nothing, the
            ' same value as the no-exception case.
            Logging.LogException(ex, "CheckNLISExceptionsKnockingBox")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a new two-element array {status code, program code} from the first NLISExceptions
    ''' row for the RFID. Returns Nothing when no row matches or the query fails.
    ''' </summary>
    Private Function ExtractExceptionCodes(strRFID As String) As String()
        Dim cnTemp As SqlConnection = Nothing
        Dim sqlCommand As SqlCommand = Nothing
        Dim sqlReader As SqlDataReader = Nothing

        ' Slot 0 holds the status code and slot 1 the program code, the order in which
        ' ExtractActionAndInstruction takes them.
        Dim arrExceptionCodes(0 To 1) As String

        Try
            cnTemp = New SqlConnection(My.Settings.ConnectionString)

            Dim strQuery As String = "SELECT fldNLISExceptionStatusCode, " &
                "fldNLISExceptionProgramCode " &
                "FROM NLISExceptions " &
                "WHERE fldNLISExceptionRFID=@RFID"

            cnTemp.Open()
            sqlCommand = New SqlCommand(strQuery, cnTemp)
            sqlCommand.Parameters.AddWithValue("@RFID", If(strRFID, ""))
            sqlReader = sqlCommand.ExecuteReader()
            With sqlReader
                ' Returning inside the loop uses only the first row, and later rows for the same
                ' RFID are ignored. The Finally block still runs on that return and closes the
                ' reader and connection.
                While .Read()
                    ' Convert.ToString turns DBNull into an empty string rather than throwing.
                    arrExceptionCodes(0) = Convert.ToString(sqlReader(0))
                    arrExceptionCodes(1) = Convert.ToString(sqlReader(1))
                    Return arrExceptionCodes
                End While
            End With
        Catch ex As Exception
            Logging.LogException(ex, "ExtractExceptionCodes")
        Finally
            If sqlReader IsNot Nothing Then sqlReader.Close()
            If sqlCommand IsNot Nothing Then sqlCommand.Dispose()
            cnTemp.Close()
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Parameters and return type are untyped. On success it returns a String array {action,
    ''' instructions}, with "N/A" in both when no NLISTesting row matches the status and program
    ''' pair. If an exception is logged, no Return runs and the result is Nothing.
    ''' </summary>
    Private Function ExtractActionAndInstruction(strStatusCode As Object, strProgramCode As Object)
        Dim cnTemp As SqlConnection = Nothing
        Dim sqlCommand As SqlCommand = Nothing
        Dim sqlReader As SqlDataReader = Nothing

        Dim arrActionInstruction(0 To 1) As String

        Try
            cnTemp = New SqlConnection(My.Settings.ConnectionString)

            Dim strQuery As String = "SELECT fldNLISTestingAction, " &
                "fldNLISTestingInstructions " &
                "FROM NLISTesting " &
                "WHERE fldNLISTestingstatusCode=@StatusCode" &
                " AND fldNLISTestingProgram=@ProgramCode"

            cnTemp.Open()
            sqlCommand = New SqlCommand(strQuery, cnTemp)
            ' Nothing is bound as an empty string, which matches only rows whose code is empty.
            sqlCommand.Parameters.AddWithValue("@StatusCode", If(strStatusCode, ""))
            sqlCommand.Parameters.AddWithValue("@ProgramCode", If(strProgramCode, ""))
            sqlReader = sqlCommand.ExecuteReader()
            With sqlReader
                While .Read()
                    arrActionInstruction(0) = Convert.ToString(sqlReader(0))
                    arrActionInstruction(1) = Convert.ToString(sqlReader(1))
                    Return arrActionInstruction
                End While
            End With

            ' When no testing rule matches, both parts get "N/A". The caller still receives a
            ' non-null array and stores a row flagged as an exception.
            arrActionInstruction(0) = "N/A"
            arrActionInstruction(1) = "N/A"

            Return arrActionInstruction
        Catch ex As Exception
            Logging.LogException(ex, "ExtractActionAndInstruction")
        Finally
            If sqlReader IsNot Nothing Then sqlReader.Close()
            If sqlCommand IsNot Nothing Then sqlCommand.Dispose()
            cnTemp.Close()
        End Try
    End Function

#End Region

#End Region

#Region "UNIT - Boning Room Carton Scale"

    ''' <summary>
    ''' SerialNET port objects held as fields so the weight method, OpenSerialPorts and
    ''' CloseSerialPorts share them. They are recreated on each weight request.
    ''' </summary>
    Private WithEvents objRS232CartonScale As Port
    Private WithEvents objRS232BulkScale As Port

    ''' <summary>
    ''' Reads one weight from the boning room entry scale over RS-232. It loads configuration, picks
    ''' packet triggers by scale type, reads a packet with up to five attempts, parses it by type
    ''' and converts it to Decimal. Any failure is logged and the function returns the Decimal
    ''' default, 0.
    ''' </summary>
    <WebMethod(Description:="Get Boning Room Entry Carcass Scale.")>
    Public Function GetBoningRoomEntryCarcassWeight() As Decimal
        Dim intNumRetries As Integer
        Dim objLicense As New SerialNET.License
        Dim dstTemp As New DataSet
        Dim strSPCommand As String
        Dim strWeight As String

        Dim connectionString As String = My.Settings.ConnectionString

        Try
            ' The whole CONFIG table is reloaded into htAppConfig on every call. OpenSerialPorts
            ' reads port, baud, data bits, parity and stop bits from it, so configuration changes
            ' apply on the next request.
            strSPCommand = "SELECT fldConfigKey AS [Key], fldConfigValue AS Value FROM dbo.CONFIG"
            dstTemp = SqlHelper.ExecuteDataset(connectionString, CommandType.Text, strSPCommand)

            htAppConfig = ConvertDataTableToHashTable(dstTemp.Tables(0))

            objLicense.LicenseKey = "YOUR-SERIALNET-LICENSE-KEY"

            ' Both ports are created although only the carton port is read, because
            ' CloseSerialPorts("All") touches both.
            objRS232CartonScale = New Port
            objRS232BulkScale = New Port

            ' Only AND, TOLEDO and ACOM set the triggers. Any other configured type keeps whatever
            ' values the shared trigger fields already held. For example, TOLEDO frames a packet
            ' between Chr(2) and Chr(13).
            Select Case UCase(htAppConfig("BoningEntryScaleType"))
                Case "AND" 'AND Scale
                    intTimeout = 1200
                    strStartPacketTrigger = "ST"
                    strEndPacketTrigger = Chr(10)
                Case "TOLEDO" 'Toledo Scale
                    intTimeout = 1200
                    strStartPacketTrigger = Chr(2)
                    strEndPacketTrigger = Chr(13)
                Case "ACOM" 'AVERY BERKEL (ACOM)
                    intTimeout = 1200
                    strStartPacketTrigger = Chr(1)
                    strEndPacketTrigger = Chr(4)
            End Select

            intNumRetries = 5       'Number of times to retry on scale read errors
            ' The timeout is reset to 1200 regardless of scale type, so the timeouts set in the
            ' Select have no effect.
            intTimeout = 1200 '1200 default
            strRXDDataCartonScale = ""

            ' Up to five attempts, leaving early on the first non-empty packet. After five empty
            ' reads the packet stays empty and parsing goes ahead anyway.
            Do While intNumRetries > 0
                ' All ports are disabled before the carton port opens, so a port left enabled by
                ' an earlier attempt is released first.
                CloseSerialPorts("All")

                OpenSerialPorts("Carton")

                strRXDDataCartonScale = ""

                ' This Try has no Catch. The Finally disables the carton port even when Read
                ' throws, and the exception then leaves the loop for the outer Catch, ending the
                ' retries.
                Try
                    strRXDDataCartonScale = objRS232CartonScale.Read(strStartPacketTrigger, strEndPacketTrigger, intTimeout)
                Finally
                    CloseSerialPorts("Carton")
                End Try

                If strRXDDataCartonScale <> "" Then
                    Exit Do
                End If

                intNumRetries = intNumRetries - 1
            Loop

            ' Passes the raw configured type, which FindBoningRoomScaleWeight upper-cases. Most
            ' parsers return text shaped like "N12.340 KG".
            strWeight = FindBoningRoomScaleWeight(htAppConfig("BoningEntryScaleType"), strRXDDataCartonScale)

            ' Strips the leading "N" and trailing " KG". "N12.340 KG" has length 10, so Mid from 2
            ' for 6 characters gives "12.340". An empty weight gives length -4, Mid raises
            ' ArgumentException, and the Catch yields 0.
            strWeight = Mid(strWeight, 2, Len(strWeight) - 4)

            Return CDec(strWeight)
        Catch ex As Exception
            Logging.LogException(ex, "GetBoningRoomEntryCarcassWeight")
        End Try
    End Function

    ''' <summary>
    ''' Configures and enables one port, "Carton" or "Bulk", from htAppConfig and the shared timeout
    ''' and trigger fields, so those must be set first. Any other name does nothing. Errors are
    ''' logged, and the port may be left partly configured and disabled.
    ''' </summary>
    Private Sub OpenSerialPorts(strScale As String)
        Try
            Select Case strScale
                Case "Carton"
                    ' A setting like "COM3" becomes "3" via Mid from character 4, which is
                    ' converted implicitly to the port number.
                    intCommPort = Mid(htAppConfig("BoningEntryCartonScalePort"), 4)
                    intBaud = htAppConfig("BoningEntryCartonScaleBaud")
                    intData = htAppConfig("BoningEntryCartonScaleDataBits")

                    objRS232CartonScale.ComPort = intCommPort
                    objRS232CartonScale.BaudRate = intBaud
                    objRS232CartonScale.ByteSize = intData

                    ' Any parity value other than Even, Odd or None, including a missing key,
                    ' selects Mark.
                    Select Case htAppConfig("BoningEntryCartonScaleParity")
                        Case "Even"
                            objRS232CartonScale.Parity = SerialNET.Parity.Even
                        Case "Odd"
                            objRS232CartonScale.Parity = SerialNET.Parity.Odd
                        Case "None"
                            objRS232CartonScale.Parity = SerialNET.Parity.None
                        Case Else
                            objRS232CartonScale.Parity = SerialNET.Parity.Mark
                    End Select

                    ' Only the exact string "1" gives one stop bit. Every other value gives two.
                    If htAppConfig("BoningEntryCartonScaleStopBits") = "1" Then
                        objRS232CartonScale.StopBits = SerialNET.StopBits.One
                    Else
                        objRS232CartonScale.StopBits = SerialNET.StopBits.Two
                    End If

                    objRS232CartonScale.Timeout = intTimeout
                    objRS232CartonScale.StartTrigger = strStartPacketTrigger
                    objRS232CartonScale.EndTrigger = strEndPacketTrigger
                    objRS232CartonScale.Enabled = True
                Case "Bulk"
                    ' Same steps as the carton branch, using the BoningEntryBulkScale keys and the
                    ' bulk port.
                    intCommPort = Mid(htAppConfig("BoningEntryBulkScalePort"), 4)
                    intBaud = htAppConfig("BoningEntryBulkScaleBaud")
                    intData = htAppConfig("BoningEntryBulkScaleDataBits")

                    objRS232BulkScale.ComPort = intCommPort
                    objRS232BulkScale.BaudRate = intBaud
                    objRS232BulkScale.ByteSize = intData

                    Select Case htAppConfig("BoningEntryBulkScaleParity")
                        Case "Even"
                            objRS232BulkScale.Parity = SerialNET.Parity.Even
                        Case "Odd"
                            objRS232BulkScale.Parity = SerialNET.Parity.Odd
                        Case "None"
                            objRS232BulkScale.Parity = SerialNET.Parity.None
                        Case Else
                            objRS232BulkScale.Parity = SerialNET.Parity.Mark
                    End Select

                    If htAppConfig("BoningEntryBulkScaleStopBits") = "1" Then
                        objRS232BulkScale.StopBits = SerialNET.StopBits.One
                    Else
                        objRS232BulkScale.StopBits = SerialNET.StopBits.Two
                    End If

                    objRS232BulkScale.Timeout = intTimeout
                    objRS232BulkScale.StartTrigger = strStartPacketTrigger
                    objRS232BulkScale.EndTrigger = strEndPacketTrigger
                    objRS232BulkScale.Enabled = True
            End Select
        Catch ex As Exception
            Logging.LogException(ex, "OpenSerialPorts")
        End Try
    End Sub

    ''' <summary>
    ''' Disables "Carton", "Bulk", or both for "All". Any other name does nothing. Failures, such as
    ''' a port field still Nothing, are logged rather than raised.
    ''' </summary>
    Private Sub CloseSerialPorts(strScale As String)
        Try
            Select Case strScale
                Case "Carton"
                    objRS232CartonScale.Enabled = False
                Case "Bulk"
                    objRS232BulkScale.Enabled = False
                Case "All"
                    objRS232CartonScale.Enabled = False
                    objRS232BulkScale.Enabled = False
            End Select
        Catch ex As Exception
            Logging.LogException(ex, "CloseSerialPorts")
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches on the upper-cased scale type to a format-specific parser, and unknown types
    ''' yield an empty string. "ACOM" and "AVERY BERKEL" are separate types here. If an exception is
    ''' logged, no Return runs and the result is Nothing.
    ''' </summary>
    Private Function FindBoningRoomScaleWeight(strScaleType As String, strPacket As String) As String
        Dim strWeight As String

        Try
            Select Case UCase(strScaleType)
                Case "AVERY BERKEL"
                    strWeight = FindAveryBerkelWeight(strPacket)
                Case "TOLEDO"
                    strWeight = FindToledoWeight(strPacket)
                Case "TOLEDO2"
                    strWeight = FindToledo2Weight(strPacket)
                Case "TOLEDO3"
                    strWeight = FindToledo3Weight(strPacket)
                Case "SASTEK"
                    strWeight = FindSastekWeight(strPacket)
                Case "AND"
                    strWeight = FindANDWeight(strPacket)
                Case "AND2"
                    strWeight = FindAND2Weight(strPacket)
                Case "ACOM"
                    strWeight = FindACOMWeight(strPacket)
                Case "ISHIDA"
                    strWeight = FindISHIDAWeight(strPacket)
                Case "CUSTOM"
                    strWeight = FindCustomScaleWeight(strPacket)
                Case "WDBRN1"
                    strWeight = FindWDBRN1Weight(strPacket)
                Case "WDBRN2"
                    strWeight = FindWDBRN2Weight(strPacket)
                Case "WDBRN3"
                    strWeight = FindWDBRN3Weight(strPacket)
                Case "WDBRN4"
                    strWeight = FindWDBRN4Weight(strPacket)
                Case "WDBRN5"
                    strWeight = FindWDBRN5Weight(strPacket)
                Case "WDBRN6"
                    strWeight = FindWDBRN6Weight(strPacket)
                Case Else
                    strWeight = ""
            End Select

            Return strWeight
        Catch ex As Exception
            Logging.LogException(ex, "FindBoningRoomScaleWeight")
        End Try
    End Function

    ''' <summary>
    ''' Returns the sign character at position 26 followed by the trimmed text from position 27 on,
    ''' upper-cased. It lacks the "N…KG" wrapper the other parsers add.
    ''' </summary>
    Function FindAveryBerkelWeight(strPacket As String) As String
        Dim strWeight As String

        Try
            strWeight = ""
            'For AVERY-BERKEL Round platform indicator (920i?)
            'Position 26 sign +,-
            'Position 27-33 weight text
            strWeight = UCase((Mid(strPacket, 26, 1)) & Trim(Mid(strPacket, 27)))

        Catch ex As Exception
            Logging.LogException(ex, "FindAveryBerkelWeight")
        End Try

        Return strWeight
    End Function

    ''' <summary>
    ''' Reads seven characters from position 4 as a whole number of hundredths, so "0012345" becomes
    ''' 123.45 and is returned as "N123.450 KG". Non-numeric text counts as 0 and gives "N0.000 KG".
    ''' A negative reading gives "".
    ''' </summary>
    Function FindToledoWeight(strPacket As String) As String
        Dim sngWeight As Single
        Dim strTemp As String
        Dim strWeight As String

        Try
            strWeight = ""
            'For Toledo Round platform indicator
            'Position 2 Control or ASCII Code 02 (Start indicator)
            'Position 3 Space character
            'Position 4-10 weight digits
            'Number of digits =7
            'Number of decimal places =2
            strTemp = Mid(strPacket, 4, 7)
            sngWeight = 0
            If IsNumeric(Trim(strTemp)) = True Then
                sngWeight = CSng(Trim(strTemp)) / 100
            End If
            If sngWeight >= 0 Then
                ' "###0.000" always shows at least one integer digit and exactly three decimals.
                ' This produces the fixed "N" prefix and " KG" suffix that
                ' GetBoningRoomEntryCarcassWeight strips by position.
                strWeight = "N" & Format(sngWeight, "###0.000") & " KG"
            Else
                strWeight = ""
            End If

        Catch ex As Exception
            Logging.LogException(ex, "FindToledoWeight")
        End Try

        Return strWeight
    End Function

    ''' <summary>
    ''' Same layout as FindToledoWeight but in tenths, so "0012345" gives 1234.5 and returns
    ''' "N1234.500 KG".
    ''' </summary>
    Public Function FindToledo2Weight(strPacket As String) As String
        Dim sngWeight As Single
        Dim strTemp As String
        Dim strWeight As String

        Try
            strWeight = ""
            'For Toledo Square platform indicator
            'Position 2 Control or ASCII Code 02 (Start indicator)
            'Position 3 Space character
            'Position 4-10 weight digits
            'Number of digits =7
            'Number of decimal places =1
            strTemp = Mid(strPacket, 4, 7)
            sngWeight = 0
            If IsNumeric(Trim(strTemp)) = True Then
                sngWeight = CSng(Trim(strTemp)) / 10
            End If
            If sngWeight >= 0 Then
                strWeight = "N" & Format(sngWeight, "###0.000") & " KG"
            Else
                strWeight = ""
            End If

        Catch ex As Exception
            Logging.LogException(ex, "FindToledo2Weight")
        End Try

        Return strWeight
    End Function

    ''' <summary>
    ''' Identical to FindToledoWeight, dividing the seven-character field by 100.
    ''' </summary>
    Public Function FindToledo3Weight(strPacket As String) As String
        Dim sngWeight As Single
        Dim strTemp As String
        Dim strWeight As String

        Try
            strWeight = ""
            'For Toledo Square platform indicator
            'Position 2 Control or ASCII Code 02 (Start indicator)
            'Position 3 Space character
            'Position 4-10 weight digits
            'Number of digits =7
            'Number of decimal places =2
            strTemp = Mid(strPacket, 4, 7)
            sngWeight = 0
            If IsNumeric(Trim(strTemp)) = True Then
                sngWeight = CSng(Trim(strTemp)) / 100
            End If
            If sngWeight >= 0 Then
                strWeight = "N" & Format(sngWeight, "###0.000") & " KG"
            Else
                strWeight = ""
            End If

        Catch ex As Exception
            Logging.LogException(ex, "FindToledo3Weight")
        End Try

        Return strWeight
    End Function

    ''' <summary>
    ''' Parses only when the packet contains a line feed, otherwise it returns "". Characters 8 to
    ''' 14 hold the net kilograms as written, with no scaling, so " 20.000" becomes "N20.000 KG".
    ''' </summary>
    Public Function FindANDWeight(strPacket As String) As String
        Dim sngWeight As Single
        Dim strTemp As String
        Dim strWeight As String

        Try
            strWeight = ""
            'AND BR-9770
            'USE THIS STRING TO PARSE
            'AND DISPLAY 1kg ST, 20.000 kg NT Char.10 – 16, NET Weight (kg), Right Justified, 7 chars
            If InStr(strPacket, Chr(10)) <> 0 Then
                strTemp = Mid(strPacket, 8, 7)
                sngWeight = 0
                If IsNumeric(Trim(strTemp)) Then
                    sngWeight = CSng(Trim(strTemp))
                End If
                If sngWeight >= 0 Then
                    strWeight = "N" & Format(sngWeight, "###0.000") & " KG"
                Else
                    strWeight = ""
                End If
            End If

        Catch ex As Exception
            Logging.LogException(ex, "FindANDWeight")
        End Try

        Return strWeight
    End Function

    ''' <summary>
    ''' Also requires a line feed. It takes eight characters from position 5 unscaled, so "  +0.096"
    ''' becomes "N0.096 KG".
    ''' </summary>
    Public Function FindAND2Weight(strPacket As String) As String
        Dim sngWeight As Single
        Dim strTemp As String
        Dim strWeight As String

        Try
            strWeight = ""
            'AND CF-651G
            'USE THIS STRING TO PARSE
            'AND DISPLAY 1kg "STq" & Chr(13)_   ST, +0.096 kg NT Char.8-16, Net weight, Right Justified, 9 chars. AND1301 Serial & CF 651G Display 1kg
            'USE THIS STRING TO PARSE
            'AND DISPLAY 1kg "USq" & Chr(13)    ST, +0.096 kg NT Char.8-16, Net weight, Right Justified, 9 chars. AND1301 Serial & CF 651G Display 1000kgD=1
            If InStr(strPacket, Chr(10)) <> 0 Then
                strTemp = Mid(strPacket, 5, 8)
                sngWeight = 0
                If IsNumeric(Trim(strTemp)) Then
                    sngWeight = CSng(Trim(strTemp))
                End If
                If sngWeight >= 0 Then
                    strWeight = "N" & Format(sngWeight, "###0.000") & " KG"
                Else
                    strWeight = ""
                End If
            End If

        Catch ex As Exception
            Logging.LogException(ex, "FindAND2Weight")
        End Try

        Return strWeight
    End Function

    ''' <summary>
    ''' Takes six characters from position 3 with no line-feed check. IsNumeric tests the untrimmed
    ''' text, then the trimmed text is converted unscaled. Non-numeric text gives "N0.000 KG", and a
    ''' negative value gives "".
    ''' </summary>
    Function FindACOMWeight(strPacket As String) As String
        Dim sngWeight As Single
        Dim strTemp As String
        Dim strWeight As String

        Try
            strWeight = ""
            strTemp = Mid(strPacket, 3, 6)
            If IsNumeric(strTemp) Then
                sngWeight = CSng(Trim(strTemp))
            Else
                sngWeight = 0
            End If
            If sngWeight >= 0 Then
                strWeight = "N" & Format(sngWeight, "###0.000") & " KG"
            Else
                strWeight = ""
            End If

        Catch ex As Exception
            Logging.LogException(ex, "FindACOMWeight")
        End Try

        Return strWeight
    End Function

#End Region

End Class
