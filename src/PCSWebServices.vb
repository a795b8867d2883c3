' Web methods over the KILL, LOT and TRANSACTION tables support MSA grading of carcasses and read
' and write the lot and carcass MSA data. GradeMSACarcasseData first calls
' CheckCarcassMSAGradable. That check compares the carcass row with thresholds from the
' application config table, records failure digits through UpdateMSAGroupCodeReason and may set
' boning group "99". Only a carcass that passes is handed to MSAGrade. Most methods call LogAccess
' on entry, catch every exception, pass it to LogException and return a default value, so callers
' must not expect exceptions.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.IO
Imports Microsoft.ApplicationBlocks.Data
Imports Valtatia.Logging
Imports SerialNET

<WebService(Namespace:="http://tempuri.org//PCSWebServices")>
Partial Public Class PCSWebServices : Inherits System.Web.Services.WebService


#Region " Web Service Methods "

    <WebMethod()>
    Public Function About() As String

        Dim strAbout As String

        LogAccess("About")

        Try

            Dim writer As New StringWriter()
            Dim objInfo As New AssemblyInfo()

            writer.WriteLine(objInfo.Title)
            writer.WriteLine(String.Format("Version {0}", objInfo.Version))
            writer.WriteLine(objInfo.Copyright)
            writer.WriteLine("")
            writer.WriteLine(objInfo.Description)
            writer.WriteLine("")
            writer.WriteLine(objInfo.CodeBase)

            strAbout = writer.ToString()
            ' The text has already been captured by ToString, so closing the writer here loses
            ' nothing.
            writer.Close()

            Return strAbout

        Catch ex As Exception
            Return ex.Message

        End Try

    End Function

    <WebMethod(Description:="Gets the current date and time from the server.")>
    Public Function GetDateTime() As DateTime

        ' DateTime.Now is the server's local clock, not UTC.
        Return DateTime.Now

    End Function

    ' --------------------------------------------------------------
    <WebMethod(Description:="MSA grading for each kill.")>
    Public Function MSAGrading(lngKillNumber As Long) As String

        Try

            ' Loads the cut/cook rows with @MSACutCookIsActive set to True and passes them, with
            ' the kill number, to clsMSA.Grade.
            Return clsMSA.Grade(clsPCSMSACutCook.GetDataSetLikeSort("MSACutCookIndex", {New SqlParameter("@MSACutCookIsActive", True)}), lngKillNumber)

        Catch ex As Exception
            ' After a logged exception the function falls out of the Try and returns Nothing, the
            ' default for String.
            LogException(ex, "MSAGrading")

        End Try

    End Function
    ' --------------------------------------------------------------
    <WebMethod(Description:="Grade MSA Data Based on Kill Number.")>
    Public Function GradeMSACarcasseData(lngKillNumber As Long) As String

        Dim strTemp As String

        LogAccess("GradeMSACarcasseData")

        Try

            ' The gradability check has side effects: it can write reason digits and boning group
            ' "99" before any grading happens.
            If CheckCarcassMSAGradable(lngKillNumber)
                strTemp = MSAGrade(lngKillNumber)
            Else
                ' The Integer 99 is converted to the String "99", so callers receive "99" for a
                ' carcass that fails the check.
                strTemp = 99
            End If

            Return strTemp

        Catch ex As Exception

            LogException(ex, "GradeMSACarcasseData")

        End Try

        ' Reached only after an exception, so "" tells a failure apart from the "99" result.
        GradeMSACarcasseData = ""

    End Function
    ' ------------------------------------------------------------------------------------
    Public Sub UpdateMSAGroupCodeReason(lngKillNumber As Long, intGradeCode As Integer)

        Dim strSQL As String
        Dim intExistGradeCode As Integer

        LogAccess("UpdateMSAGroupCodeReason")

        Try

            ' A grade code of 0 replaces the stored code outright and clears any digits collected
            ' so far.
            If intGradeCode = 0 Then
                strSQL = "UPDATE [KILL] SET fldMSAGradeCode = " & intGradeCode & " WHERE ([KILL].fldKillNumber = " & lngKillNumber & ")"
                SqlHelper.ExecuteNonQuery(My.Settings.ConnectionString, CommandType.Text, strSQL)
            Else
                ' Non-zero codes are added as decimal digits after the existing code. For example,
                ' existing 4 and new 1 give "41", which is stored as 41. Existing 0 and new 4 give
                ' "04", which is stored as 4.
                intExistGradeCode = GetKillGradeCode(lngKillNumber)
                ' InStr is a substring test, so a digit already in the stored code is not added
                ' again. For example, existing 41 and new 1 makes no change.
                If InStr(intExistGradeCode.ToString, intGradeCode.ToString) <= 0 Then
                    ' Once the joined digits exceed the Integer range, CInt throws. The exception
                    ' is logged and the stored code stays as it was.
                    strSQL = "UPDATE [KILL] SET fldMSAGradeCode = " & CInt(intExistGradeCode.ToString & intGradeCode.ToString) & " WHERE ([KILL].fldKillNumber = " & lngKillNumber & ")"
                    SqlHelper.ExecuteNonQuery(My.Settings.ConnectionString, CommandType.Text, strSQL)
                End If
            End If

        Catch ex As Exception
            LogException(ex, "UpdateMSAGroupCodeReason")

        End Try

    End Sub
    ' ------------------------------------------------------------------------------------------
    Private Function CheckCarcassMSAGradable(lngKillNumber As Long) As Boolean

        Dim strSQL As String

        LogAccess("CheckCarcassMSAGradable")

        Try

            ' Starts as gradable. Each failed test sets it to False, but the later tests still
            ' run, so every applicable reason digit gets recorded.
            CheckCarcassMSAGradable = True

            ' The config table is reloaded on each call, so threshold changes take effect without
            ' a restart.
            htAppConfig = GetApplicationConfigHashTable()

            strSQL = "SELECT * FROM [KILL] WHERE (fldKillNumber = " & lngKillNumber & ")"
            Using objTable As DataSet = SqlHelper.ExecuteDataset(My.Settings.ConnectionString, CommandType.Text, strSQL)
                If objTable.Tables(0).Rows.Count > 0 Then
                    ' A loin temperature above the limit makes the carcass ungradable but records
                    ' no reason digit. The pH test records 4 and the fat test records 1.
                    If objTable.Tables(0).Rows(0)("fldMSALoinTemp") > CSng(htAppConfig("MSAMaxTemp")) Then
                        CheckCarcassMSAGradable = False
                    End If

                    If objTable.Tables(0).Rows(0)("fldMSAPHU") > CSng(htAppConfig("MSAMaxPH")) Then
                        CheckCarcassMSAGradable = False
                        UpdateMSAGroupCodeReason(lngKillNumber, 4)
                    End If

                    ' MSAUseP8 is upper-cased before the compare, so any casing of "true" selects
                    ' fldKillFatScore. Any other value selects fldMSARibFat. Both are tested
                    ' against the same MSAMinFat.
                    If UCase(htAppConfig("MSAUseP8")) = "TRUE" Then
                        If objTable.Tables(0).Rows(0)("fldKillFatScore") < CInt(htAppConfig("MSAMinFat")) Then
                            CheckCarcassMSAGradable = False
                            UpdateMSAGroupCodeReason(lngKillNumber, 1)
                        End If
                    Else
                        If objTable.Tables(0).Rows(0)("fldMSARibFat") < CInt(htAppConfig("MSAMinFat")) Then
                            CheckCarcassMSAGradable = False
                            UpdateMSAGroupCodeReason(lngKillNumber, 1)
                        End If
                    End If
                Else
                    ' A kill number with no KILL row is treated as ungradable.
                    CheckCarcassMSAGradable = False
                End If

                'MSA BoningGroup update for UG
                If (CheckCarcassMSAGradable = False Or GetKillGradeCode(lngKillNumber) > 0) Then
                    UpdateMSABoningGroup(lngKillNumber, "99")
                End If
            End Using

        Catch ex As Exception
            LogException(ex, "CheckCarcassMSAGradable")
            ' A carcass that could not be checked is not graded.
            CheckCarcassMSAGradable = False

        End Try

    End Function
    ' -------------------------------------------------------
    Private Function GetUngradeReason(lngKillNumber As Long) As String

        ' Builds readable reasons from the same tests as CheckCarcassMSAGradable, plus a meat
        ' colour test. It only reads and never writes reason codes or boning groups.
        Dim strReason As String = String.Empty
        Dim strSQL As String

        LogAccess("GetUngradeReason")

        Try

            htAppConfig = GetApplicationConfigHashTable()

            strSQL = "SELECT * FROM [KILL] WHERE (fldKillNumber = " & lngKillNumber & ")"
            Using objTable As DataSet = SqlHelper.ExecuteDataset(My.Settings.ConnectionString, CommandType.Text, strSQL)
                If objTable.Tables(0).Rows.Count > 0 Then
                    If objTable.Tables(0).Rows(0)("fldMSALoinTemp") > CSng(htAppConfig("MSAMaxTemp")) Then
                        strReason = strReason & "Loin Temp Above " & htAppConfig("MSAMaxTemp") & ". "
                    End If

                    If objTable.Tables(0).Rows(0)("fldMSAPHU") > CSng(htAppConfig("MSAMaxPH")) Then
                        strReason = strReason & "PH Above " & htAppConfig("MSAMaxPH") & ". "
                    End If

                    ' Only the first character of fldMSAMeatColour is compared as a number, so
                    ' "3A" is read as 3. A non-numeric first character throws, and the reasons
                    ' gathered up to that point are still returned.
                    If CSng(Mid(objTable.Tables(0).Rows(0)("fldMSAMeatColour"), 1, 1)) > CSng(htAppConfig("MSAMaxMeatColour")) Then
                        strReason = strReason & "Meat Colour Above " & htAppConfig("MSAMaxMeatColour") & ". "
                    End If

                    If UCase(htAppConfig("MSAUseP8")) = "TRUE" Then
                        If objTable.Tables(0).Rows(0)("fldKillFatScore") < CInt(htAppConfig("MSAMinFat")) Then
                            strReason = strReason & "Fat Below " & htAppConfig("MSAMinFat") & ". "
                        End If
                    Else
                        If objTable.Tables(0).Rows(0)("fldMSARibFat") < CInt(htAppConfig("MSAMinFat")) Then
                            strReason = strReason & "Fat Below " & htAppConfig("MSAMinFat") & ". "
                        End If
                    End If
                End If
            End Using

        Catch ex As Exception
            LogException(ex, "GetUngradeReason")

        End Try

        ' An empty string means the carcass passed, the row was missing, or an exception came
        ' before any reason was added.
        Return strReason

    End Function
    ' ------------------------------------------------------------------------------------------
    <WebMethod(Description:="Grade Lot ID from Kill Numnber.")>
    Public Function GetLotIDFromKillNumber(lngKillNumber As Long) As Long

        Dim dtsTemp As DataSet

        LogAccess("GetLotIDFromKillNumber")

        Try

            ' The INNER JOIN leaves no row when the kill has no matching LOT. In that case the
            ' function returns 0.
            GetLotIDFromKillNumber = 0
            dtsTemp = ReturnSQLDatabaseTableDataset("SELECT dbo.LOT.fldLotID FROM dbo.[KILL] INNER JOIN dbo.LOT ON dbo.[KILL].fldLotID = dbo.LOT.fldLotID WHERE (dbo.[KILL].fldKillNumber = " & lngKillNumber & ")")
            If dtsTemp.Tables(0).Rows.Count > 0 Then
                GetLotIDFromKillNumber = dtsTemp.Tables(0).Rows(0)("fldLotID")
            End If

            Return GetLotIDFromKillNumber

        Catch ex As Exception

            ' The function variable was set to 0 before the query, so an exception also yields 0.
            LogException(ex, "GetLotIDFromKillNumber")

        End Try

    End Function
    '---------------------------------------------------------------
    <WebMethod(Description:="Get Pieces From Transaction ID.")>
    Public Function GetPiecesFromTransactionID(lngTransactionID As Long) As Integer

        Dim dtsTemp As DataSet

        LogAccess("GetPiecesFromTransactionID")

        Try

            ' Starts at 0, and the Return sits outside the Try. A missing transaction or an
            ' exception therefore both give 0.
            GetPiecesFromTransactionID = 0
            dtsTemp = ReturnSQLDatabaseTableDataset("SELECT fldTransactionPieces FROM [TRANSACTION] WHERE (fldTransactionID = " & lngTransactionID & ")")
            If dtsTemp.Tables(0).Rows.Count > 0 Then
                GetPiecesFromTransactionID = dtsTemp.Tables(0).Rows(0)("fldTransactionPieces")
            End If

        Catch ex As Exception

            LogException(ex, "GetPiecesFromTransactionID")

        End Try

        Return GetPiecesFromTransactionID

    End Function
    '---------------------------------------------------------------
    <WebMethod(Description:="Grade Lot ID No and Date from Kill Numnber.")>
    Public Function GetLotIDNoDateFromKillNumber(lngKillNumber As Long) As String

        Dim dtsTemp As DataSet

        LogAccess("GetLotIDNoDateFromKillNumber")

        Try

            GetLotIDNoDateFromKillNumber = ""
            dtsTemp = ReturnSQLDatabaseTableDataset("SELECT dbo.LOT.fldLotID, dbo.LOT.fldLotNumber, dbo.LOT.fldDate FROM dbo.[KILL] INNER JOIN dbo.LOT ON dbo.[KILL].fldLotID = dbo.LOT.fldLotID WHERE (dbo.[KILL].fldKillNumber = " & lngKillNumber & ")")
            If dtsTemp.Tables(0).Rows.Count > 0 Then
                ' Returns lot ID, lot number and date joined by commas, with the date in
                ' dd/MM/yyyy form. No linked lot gives "".
                GetLotIDNoDateFromKillNumber = dtsTemp.Tables(0).Rows(0)("fldLotID") & "," & dtsTemp.Tables(0).Rows(0)("fldLotNumber") & "," & Format(dtsTemp.Tables(0).Rows(0)("fldDate"), "dd/MM/yyyy")
            End If

            Return GetLotIDNoDateFromKillNumber

        Catch ex As Exception

            LogException(ex, "GetLotIDNoDateFromKillNumber")

        End Try

    End Function
    '---------------------------------------------------------------
    <WebMethod(Description:="Verify Lot Data For MSA Grading")>
    Public Function VerifyLotData(lngKillNumber As Long) As Boolean

        Dim dtsTemp As DataSet
        Dim lngLotID As Long

        LogAccess("VerifyLotData")

        Try

            VerifyLotData = False
            lngLotID = 0
            dtsTemp = ReturnSQLDatabaseTableDataset("SELECT dbo.LOT.fldLotID FROM dbo.[KILL] INNER JOIN dbo.LOT ON dbo.[KILL].fldLotID = dbo.LOT.fldLotID WHERE (dbo.[KILL].fldKillNumber = " & lngKillNumber & ")")
            If dtsTemp.Tables(0).Rows.Count > 0 Then
                lngLotID = dtsTemp.Tables(0).Rows(0)("fldLotID")
            End If

        Catch ex As Exception

            LogException(ex, "VerifyLotData")

        End Try

    End Function
    '---------------------------------------------------------------
    <WebMethod(Description:="Get Lot MSA Data")>
    Public Function GetLotMSAData(lngLotID As Long) As String

        Dim dtsTemp As DataSet
        Dim strData As String

        LogAccess("GetLotMSAData")

        Try

            strData = ""
            ' Returns six comma-separated values in the same order as the SaveLotMSAData
            ' parameters: breed, HGP, rinse, milk-fed vealer, hung method, saleyard.
            dtsTemp = ReturnSQLDatabaseTableDataset("SELECT * FROM [LOT] WHERE (fldLotID= " & lngLotID & ")")
            If dtsTemp.Tables(0).Rows.Count > 0 Then
                strData = strData & dtsTemp.Tables(0).Rows(0)("fldMSABreedPerc") & ","
                strData = strData & dtsTemp.Tables(0).Rows(0)("fldMSAHGPStatus") & ","
                strData = strData & dtsTemp.Tables(0).Rows(0)("fldMSARinseFlush") & ","
                strData = strData & dtsTemp.Tables(0).Rows(0)("fldMSAMilkFedVealer") & ","
                strData = strData & dtsTemp.Tables(0).Rows(0)("fldMSAHungMethod") & ","
                strData = strData & dtsTemp.Tables(0).Rows(0)("fldMSASaleyard")
            Else
                ' A missing lot returns message text in place of the comma list, so callers must
                ' check for it before splitting.
                strData = "No Carcass MSA Data !!!"
            End If

            Return strData

        Catch ex As Exception

            LogException(ex, "GetLotMSAData")

        End Try

    End Function
    '---------------------------------------------------------------
    <WebMethod(Description:="Save Carcass MSA Data")>
    Public Function SaveLotMSAData(lngLotID As Long,
                                intBreed As Integer,
                                blnHGP As Boolean,
                                blnRinse As Boolean,
                                blnMFV As Boolean,
                                strHung As String,
                                blnSaleyard As Boolean) As Boolean

        Dim strSQL As String

        LogAccess("SaveLotMSAData")

        Try

            SaveLotMSAData = False
            ' Booleans are written as 0 or 1 and numbers are concatenated into the SQL. The hung
            ' method string goes through @HungMethod instead.
            strSQL = "UPDATE [Lot] " &
                     "SET fldMSABreedPerc = " & intBreed & ", fldMSAHGPStatus = " & IIf(blnHGP = False, 0, 1) & ", " &
                     "fldMSARinseFlush = " & IIf(blnRinse = False, 0, 1) & ", " &
                     "fldMSAMilkFedVealer = " & IIf(blnMFV = False, 0, 1) & ", " &
                     "fldMSAHungMethod = @HungMethod, " &
                     "fldMSASaleyard = " & IIf(blnSaleyard = False, 0, 1) & " " &
                     "WHERE ([Lot].fldLotID = " & lngLotID & ")"
            SqlHelper.ExecuteNonQuery(My.Settings.ConnectionString, CommandType.Text, strSQL,
                                      New SqlParameter("@HungMethod", If(strHung, String.Empty)))
            ' True means ExecuteNonQuery returned without an exception. An update that matched no
            ' lot row still returns True.
            SaveLotMSAData = True

        Catch ex As Exception
            LogException(ex, "SaveLotMSAData")

        End Try

    End Function
    '------------------------------------------------------------
    <WebMethod(Description:="Save Carcass MSA Data")>
    Public Function SaveCarcassMSAData(lngKillNumber As Long,
                                       strDNABarcode As String,
                                       sngLoinTemp As Single,
                                       intOSS As Integer,
                                       intEMA As Integer,
                                       intHumpHeight As Integer,
                                       strMeatColour As String,
                                       intFatColour As Integer,
                                       sngPHU As Single,
                                       sngAUSMB As Single,
                                       intMB As Integer,
                                       sngRibFat As Single,
                                       intRib As Integer,
                                       intGradeCode As Integer,
                                       intHidePullerDamage As Integer,
                                       intFailMisc As Integer,
                                       blnFatDist As Boolean,
                                       intOperator As Integer) As Boolean

        Dim strSQL As String

        LogAccess("SaveCarcassMSAData")

        Try

            SaveCarcassMSAData = False
            ' The two free-text fields and the grader go through parameters, and every numeric
            ' field is concatenated into the SQL. intGradeCode overwrites the whole stored code
            ' that UpdateMSAGroupCodeReason appends digits to.
            strSQL = "UPDATE [KILL] SET fldMSADNABarcode = @DNABarcode, " &
                                      "fldMSALoinTemp = " & sngLoinTemp & ", " &
                                      "fldMSAOSS = " & intOSS & ", " &
                                      "fldMSAEMA = " & intEMA & ", " &
                                      "fldMSAHumpHeight = " & intHumpHeight & ", " &
                                      "fldMSAMeatColour = @MeatColour, " &
                                      "fldMSAFatColour = " & intFatColour & ", " &
                                      "fldMSAPHU = " & sngPHU & ", " &
                                      "fldMSAAUSMB = " & sngAUSMB & ", " &
                                      "fldMSAMB = " & intMB & ", " &
                                      "fldMSARibFat = " & sngRibFat & ", " &
                                      "fldMSARib = " & intRib & ", " &
                                      "fldMSAGradeCode = " & intGradeCode & ", " &
                                      "fldMSAFailMisc = " & intFailMisc & ", " &
                                      "fldMSAHidePullerDamage = " & intHidePullerDamage & ", " &
                                      "fldMSAFatDist = " & IIf(blnFatDist = True, 1, 0) & ", " &
                                      "fldMSAGrader = @Grader " &
                                      "WHERE ([KILL].fldKillNumber = " & lngKillNumber & ")"
            SqlHelper.ExecuteNonQuery(My.Settings.ConnectionString, CommandType.Text, strSQL,
                                      New SqlParameter("@DNABarcode", If(strDNABarcode, String.Empty)),
                                      New SqlParameter("@MeatColour", If(strMeatColour, String.Empty)),
                                      New SqlParameter("@Grader", If(GetMSAGraderCode(intOperator), String.Empty)))
            ' False is returned only when an exception was caught. Updating a kill number with no
            ' row still returns True.
            SaveCarcassMSAData = True

        Catch ex As Exception
            LogException(ex, "SaveCarcassMSAData")

        End Try

    End Function
    '------------------------------------------------------------
    <WebMethod(Description:="Save Carcass MSA Boning Group")>
    Public Function SaveCarcassBoningGroup(lngKillNumber As Long,
                                       strBoningGroup As String) As Boolean

        Dim strSQL As String

        LogAccess("SaveCarcassBoningGroup")

        Try

            SaveCarcassBoningGroup = False
            ' Stores the boning group as text. CheckCarcassMSAGradable writes "99" through
            ' UpdateMSABoningGroup on its own path, and this method can overwrite that value.
            strSQL = "UPDATE [KILL] SET fldMSABoningGroup = @BoningGroup " &
                                      "WHERE ([KILL].fldKillNumber = " & lngKillNumber & ")"
            SqlHelper.ExecuteNonQuery(My.Settings.ConnectionString, CommandType.Text, strSQL,
                                      New SqlParameter("@BoningGroup", If(strBoningGroup, String.Empty)))
            SaveCarcassBoningGroup = True

        Catch ex As Exception
            LogException(ex, "SaveCarcassBoningGroup")

        End Try

    End Function

#End Region

#Region " Private Member Variables "

    Private intTimeout As Integer
    Private strStartPacketTrigger As String
    Private strEndPacketTrigger As String
    Private strRXDDataCartonScale As String
    Private intCommPort As Integer
    Private intBaud As Integer
    Private intData As Integer

#End Region

End Class
