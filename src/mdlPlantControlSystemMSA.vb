Imports Valtatia.Logging

Imports System.Math
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections
Imports System.Xml
Imports System.Data.OleDb
Imports System.Web

Imports Microsoft.ApplicationBlocks.Data
Imports System.Web.Mail
Imports System.Security.Permissions

Module mdlPlantControlSystemMSA

    ''' <summary>
    ''' The Jet text connections use this folder as their data source, so each CSV file inside it is
    ''' queried as a table by its file name, and the external grader executable is started from here
    ''' too.
    ''' </summary>
    Public Const strConstMSAGradingPath As String = "C:\Inetpub\wwwroot\PlantControlSystemWebForms\MSA"
    ''' <summary>
    ''' The same file name is written as grader input by SaveMSABoningDataForGrading and read back
    ''' for the result by GetMSABoningGroupfromOutputHotFile.
    ''' </summary>
    Public Const strMSAGradingInputFile As String = "InputFile.csv"
    ''' <summary>
    ''' The template must hold at least one data row, because SaveMSABoningDataForGrading overwrites
    ''' row 0 rather than adding a row.
    ''' </summary>
    Public Const strMSAGradingTemplateFile As String = "InputFileTemplate.csv"

    ''' <summary>
    ''' VB declares upper bounds here, so the array is 9 by 41, but the code only uses rows 0 to 7
    ''' (the eight cooking methods in sBases order) and columns 0 to 39 (the forty muscles in
    ''' fldMSAMuscleIndex order).
    ''' </summary>
    Public MSACutScores(8, 40) As Single
    ' Important arrays of MSA grader.

    Public htMuscleScores As Hashtable
    Public strUserPromptTitle As String
    Public strUserPromptMessage As String
    Public intUserPromptReturnForm As Integer
    Public lngSelectedLotID As Long
    Public strCurrentGrade As String
    ''' <summary>
    ''' Filled only inside SaveMSABoningDataForGrading. CheckCarcassMSAGradable and
    ''' GetCompanySpecBoningGroup read keys such as MSAMaxTemp, MSAMaxPH, MSAUseP8, MSAMinFat and
    ''' MSAMaxBoningGroup from it, so it must be loaded before MSAGrade runs.
    ''' </summary>
    Public htAppConfig As Hashtable
    ''' <summary>
    ''' Operator code passed to GetMSAGraderCode to fill the grader id column of the input file.
    ''' </summary>
    Public intCurrentUser As Integer

    Public strDeliveryID As Long
    Public lngSelectCustomerID As Long
    Public strSelectCustomerName As String
    Public strTruckRego As String
    Public strDeliveryNote As String

    ''' <summary>
    ''' Pads a value on the left with zeros up to intLength characters. For example, 7 with length 3
    ''' becomes "007". A value already at or over the length is returned unchanged, because the
    ''' loop's start is then at or below zero and the loop body never runs.
    ''' </summary>
    Public Function AddleadingZeros(strPacket As Object, intLength As Object) As String
        '  PARAMETERS:   strPacket  ' Value to be padded
        '                intLength  ' Length to pad the value to
        '  RETURNS:      The value padded with leading zeros.
        Try

            Dim X As Integer

            ' A database null is concatenated as an empty string, so it becomes intLength zeros,
            ' for example "000" for length 3.
            If IsDBNull(strPacket) Then
                For X = intLength To 1 Step -1
                    strPacket = "0" & strPacket
                Next

            Else
                strPacket = CStr(strPacket)
                ' The count of zeros is intLength minus the current length. For example, "45" with
                ' length 3 gives one pass and "045".
                For X = intLength - Len(strPacket) To 1 Step -1
                    strPacket = "0" & strPacket
                Next

            End If

            ' If anything above throws, the error is logged and the function returns Nothing.
            AddleadingZeros = strPacket
        Catch ex As Exception
            ' Return Error
            LogError("AddleadingZeros", ex)
        End Try
    End Function
    ''' <summary>
    ''' Runs a text query on the main connection string and returns the whole DataSet. On any
    ''' failure it logs and returns Nothing, so a caller that then reads Tables(0) throws into its
    ''' own Catch.
    ''' </summary>
    Public Function ReturnSQLDatabaseTableDataset(strSQL As String) As DataSet

        Try

            ReturnSQLDatabaseTableDataset = SqlHelper.ExecuteDataset(My.Settings.ConnectionString, CommandType.Text, strSQL)

        Catch ex As Exception
            ' Return Error
            LogError("ReturnSQLDatabaseTableDataset", ex)
        End Try
    End Function
    ''' <summary>
    ''' Same as ReturnSQLDatabaseTableDataset, but against the ConnectionStringSMS setting.
    ''' </summary>
    Public Function ReturnSQLDatabaseTableDatasetSMS(strSQL As String) As DataSet

        Try

            ReturnSQLDatabaseTableDatasetSMS = SqlHelper.ExecuteDataset(My.Settings.ConnectionStringSMS, CommandType.Text, strSQL)

        Catch ex As Exception
            ' Return Error
            LogError("ReturnSQLDatabaseTableDatasetSMS", ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when the kill's lot exists with all six MSA lot fields filled in and the
    ''' row then passes VerifyLotDataForCarcassLotData. A missing kill, a null field or a query
    ''' failure all give False.
    ''' </summary>
    Public Function VerifyLotDataForCarcass(lngKillNumber As Long) As Boolean

        Dim datLotData As DataSet

        Try
            VerifyLotDataForCarcass = False

            datLotData = ReturnSQLDatabaseTableDataset("SELECT dbo.LOT.* FROM dbo.[KILL] INNER JOIN dbo.LOT ON dbo.[KILL].fldLotID = dbo.LOT.fldLotID " _
                                                     & "WHERE (dbo.[KILL].fldKillNumber = " & CStr(lngKillNumber) & ")" _
                                                     & " AND " _
                                                     & "(dbo.LOT.fldMSASaleyard IS NOT NULL) AND " _
                                                     & "(dbo.LOT.fldMSABreedPerc IS NOT NULL) AND " _
                                                     & "(dbo.LOT.fldMSAHGPStatus IS NOT NULL) AND " _
                                                     & "(dbo.LOT.fldMSARinseFlush IS NOT NULL) AND " _
                                                     & "(dbo.LOT.fldMSAMilkFedVealer IS NOT NULL) AND " _
                                                     & "(dbo.LOT.fldMSAHungMethod IS NOT NULL)")

            ' The WHERE clause already drops lots with a null MSA field, so any row here means the
            ' lot data is complete. Only the first row is checked further.
            If datLotData.Tables(0).Rows.Count > 0 Then
                If VerifyLotDataForCarcassLotData(datLotData.Tables(0).Rows(0)) = True Then VerifyLotDataForCarcass = True
            End If

        Catch ex As Exception
            ' Return Error
            LogError("VerifyLotDataForCarcass", ex)
        End Try

    End Function
    ''' <summary>
    ''' Returns True for any row passed in, because no check runs before the assignment.
    ''' </summary>
    Public Function VerifyLotDataForCarcassLotData(drLotData As DataRow) As Boolean

        Try
            VerifyLotDataForCarcassLotData = True

        Catch ex As Exception
            ' Return Error
            LogException(ex, "VerifyLotDataForCarcassLotData")
        End Try

    End Function
    ''' <summary>
    ''' Writes the six lot-level MSA inputs that VerifyLotDataForCarcass later requires to be
    ''' non-null. Returns True only when the UPDATE runs without throwing; on failure it logs and
    ''' returns False.
    ''' </summary>
    Public Function UpdateLotMSAData(lngLotID As Long, blnSaleyard As Boolean, intBreedPerc As Integer,
                                    blnHGPStatus As Boolean, blnRinseFlush As Boolean, blnMilkFedVealer As Boolean, strHungMethod As String) As Boolean

        Dim strConnectionString As String
        Dim strSQL As String

        Try

            strConnectionString = My.Settings.ConnectionString

            ' Each Boolean is stored as 1 or 0 through IIf, and the numeric values are joined into
            ' the SQL text. Only the hung method goes in as a parameter, and a Nothing method is
            ' sent as an empty string.
            strSQL = "UPDATE [LOT] SET " _
                   & "fldMSASaleyard = " & IIf(blnSaleyard = True, 1, 0) & ", " _
                   & "fldMSABreedPerc = " & intBreedPerc & ", " _
                   & "fldMSAHGPStatus = " & IIf(blnHGPStatus = True, 1, 0) & ", " _
                   & "fldMSARinseFlush = " & IIf(blnRinseFlush = True, 1, 0) & ", " _
                   & "fldMSAMilkFedVealer = " & IIf(blnMilkFedVealer = True, 1, 0) & ", " _
                   & "fldMSAHungMethod = @HungMethod " _
                   & "WHERE ([Lot].fldLotID = " & lngLotID & ")"

            ' Run Update Query against LOT table.
            SqlHelper.ExecuteNonQuery(strConnectionString, CommandType.Text, strSQL,
                                      New SqlParameter("@HungMethod", If(strHungMethod, "")))
            ' Reached only if ExecuteNonQuery did not throw. The count of rows updated is not
            ' checked, so an unknown lot ID still returns True.
            UpdateLotMSAData = True

        Catch ex As Exception
            ' Return Error
            LogException(ex, "UpdateLotMSAData")
        End Try

    End Function
    ''' <summary>
    ''' Stores the carcass measurements that both grading paths read back from KILL. It returns True
    ''' only if the UPDATE does not throw.
    ''' </summary>
    Public Function UpdateKillMSAData(lngKillNumber As Long, lngDNABarcode As Long, sngLoinTemp As Single, intOss As Integer, intEMA As Integer,
                                    blnFatDist As Boolean, intHumpHeight As Integer,
                                    strMeatColour As String, intFatColour As Integer, sngPHU As Single, intAUSSMB As Integer,
                                      intMB As Integer, intRibFat As Integer, intRib As Integer, intGradeCode As Integer) As Boolean

        Dim strConnectionString As String
        Dim strSQL As String

        Try

            strConnectionString = My.Settings.ConnectionString

            ' Fat colour is written as a quoted string, while the other numbers are written bare.
            ' Meat colour goes in as a parameter, and Nothing becomes an empty string.
            strSQL = "UPDATE [KILL] SET " _
                   & "fldMSADNABarcode = " & lngDNABarcode & ", " _
                   & "fldMSALoinTemp = " & sngLoinTemp & ", " _
                   & "fldMSAOSS = " & intOss & ", " _
                   & "fldMSAEMA = " & intEMA & ", " _
                   & "fldMSAFatDist = " & IIf(blnFatDist = True, 1, 0) & ", " _
                   & "fldMSAHumpHeight = " & intHumpHeight & ", " _
                   & "fldMSAMeatColour = @MeatColour, " _
                   & "fldMSAFatColour = '" & intFatColour & "', " _
                   & "fldMSAPHU = " & sngPHU & ", " _
                   & "fldMSAAUSMB = " & intAUSSMB & ", " _
                   & "fldMSAMB = " & intMB & ", " _
                   & "fldMSARibFat = " & intRibFat & ", " _
                   & "fldMSARib = " & intRib & ", " _
                   & "fldMSAGradeCode = " & intGradeCode & " " _
                   & "WHERE ([KILL].fldKillNumber = " & lngKillNumber & ")"

            ' Run Update Query against KILL table.
            SqlHelper.ExecuteNonQuery(strConnectionString, CommandType.Text, strSQL,
                                      New SqlParameter("@MeatColour", If(strMeatColour, "")))
            ' As in UpdateLotMSAData, success means only that no exception was raised, not that a
            ' row matched.
            UpdateKillMSAData = True

        Catch ex As Exception
            ' Return Error
            LogException(ex, "UpdateKillMSAData")
        End Try

    End Function
    ''' <summary>
    ''' Returns the kill's lot ID, or 0 when there is no row, the value is null or the query fails.
    ''' </summary>
    Public Function GetKillLotID(lngKillNumber As Long) As Long

        Dim datMSACarcassData As DataSet


        Try

            GetKillLotID = 0

            datMSACarcassData = ReturnSQLDatabaseTableDataset("SELECT fldLotID FROM dbo.[KILL] WHERE (dbo.[KILL].fldKillNumber = " & lngKillNumber & ")")

            If datMSACarcassData.Tables(0).Rows.Count > 0 Then
                If Not IsDBNull(datMSACarcassData.Tables(0).Rows(0).Item(0)) Then GetKillLotID = datMSACarcassData.Tables(0).Rows(0).Item(0)
            End If

            ' Exit Function inside the Try still runs the Finally block, so the DataSet is
            ' disposed on this path too.
            Exit Function


        Catch ex As Exception
            ' Return Error
            LogException(ex, "GetKillLotID")
        Finally
            If datMSACarcassData IsNot Nothing Then datMSACarcassData.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Returns fldMSAGradeCode, the stored reason code digits as an integer, or 0 when there is no
    ''' row, the value is null or the query fails. MSAGrade, CheckCarcassMSAGradable and
    ''' UpdateMSAGroupCodeReason use it to read back codes that were just written.
    ''' </summary>
    Public Function GetKillGradeCode(lngKillNumber As Long) As Integer

        Dim datMSACarcassData As DataSet


        Try

            GetKillGradeCode = 0

            datMSACarcassData = ReturnSQLDatabaseTableDataset("SELECT fldMSAGradeCode FROM dbo.[KILL] WHERE (dbo.[KILL].fldKillNumber = " & lngKillNumber & ")")

            If datMSACarcassData.Tables(0).Rows.Count > 0 Then
                If Not IsDBNull(datMSACarcassData.Tables(0).Rows(0).Item(0)) Then GetKillGradeCode = datMSACarcassData.Tables(0).Rows(0).Item(0)
            End If

            Exit Function


        Catch ex As Exception
            ' Return Error
            LogException(ex, "GetKillGradeCode")
        Finally
            datMSACarcassData.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Returns the kill date, or the fixed default date set first when there is no row, the value
    ''' is null or the query fails.
    ''' </summary>
    Public Function GetKillDate(lngKillNumber As Long) As Date

        Dim datMSACarcassData As DataSet


        Try

            GetKillDate = #1/1/2000#

            datMSACarcassData = ReturnSQLDatabaseTableDataset("SELECT fldKillDate FROM dbo.[KILL] WHERE (dbo.[KILL].fldKillNumber = " & lngKillNumber & ")")

            If datMSACarcassData.Tables(0).Rows.Count > 0 Then
                If Not IsDBNull(datMSACarcassData.Tables(0).Rows(0).Item(0)) Then GetKillDate = datMSACarcassData.Tables(0).Rows(0).Item(0)
            End If

            Exit Function


        Catch ex As Exception
            ' Return Error
            LogException(ex, "GetKillDate")
        Finally
            datMSACarcassData.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Builds the grader input for one kill, runs the external grader synchronously, and returns
    ''' the group from row 0. Because SaveMSABoningDataForGrading rethrows, a failed input write
    ''' lands in this Catch, gets logged a second time, and the function returns Nothing without
    ''' running the grader.
    ''' </summary>
    Public Function ExecuteMSAGrader(lngKillNumber As Long) As String

        ' WScript.Shell Run waits for the grader to finish, and the group is then read from
        ' column 6 of the first data row.
        Try

            ' First save the boning data for input into grader.
            SaveMSABoningDataForGrading(lngKillNumber)

            ' Create the shell object
            Dim objShell As Object = CreateObject("WScript.Shell")

            ' Set the value for command
            Dim command As String = strConstMSAGradingPath & "\MSAGraderV2.exe " & strMSAGradingInputFile

            ' Run the command
            objShell.Run(command, vbMinimizedNoFocus, True)

            ' Get the boning group from hot results file.
            ExecuteMSAGrader = GetMSABoningGroupfromOutputHotFile(0)

        Catch ex As Exception
            ' Return Error
            LogException(ex, "ExecuteMSAGrader")
        End Try

    End Function
    ''' <summary>
    ''' Builds one row of grader input in the column order of the template and writes it to
    ''' InputFile.csv. The template is read through the Jet text driver, so its header decides the
    ''' column names, and WriteCSV later writes 183 columns, so the template must have at least that
    ''' many. Columns 0 to 39 are filled here and the rest keep their template values. The function
    ''' never assigns its String result.
    ''' </summary>
    Public Function SaveMSABoningDataForGrading(lngKillNumber As Long) As String

        Dim objConnection As New OleDbConnection
        'Connection to open files with
        Dim strInputFileTemplate As String
        Dim strSQL As String
        Dim strConnection As String
        Dim datData As DataSet = New DataSet()

        Dim lngProducerLicenseNo As Integer

        ' Add configuration file as we may be overwriting.
        strConnection = My.Settings.ConnectionString

        Try

            'Create constant string for open strings.
            strInputFileTemplate = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strConstMSAGradingPath & ";Extended Properties=Text;"
            ' With Extended Properties=Text, the table name in FROM is the file name inside the
            ' grading folder.
            strSQL = "Select * from " & strMSAGradingTemplateFile
            objConnection.ConnectionString = strInputFileTemplate
            objConnection.Open()

            'Open the input template
            Dim objCommand As OleDbDataAdapter = New OleDbDataAdapter(strSQL, objConnection)

            ' Only Tables(0).Rows(0) of this DataSet is used from here on.
            Dim inputTemp As DataSet = New DataSet("TextFiles")

            'Fill the input file on the grader from the file template
            objCommand.Fill(inputTemp)

            ' Get Application Config
            strSQL = "SELECT fldConfigKey AS [Key], fldConfigValue AS Value FROM dbo.CONFIG"
            ' This assignment replaces the shared htAppConfig, and it is the only place in the
            ' module that loads it. CheckCarcassMSAGradable and GetCompanySpecBoningGroup depend
            ' on this having run.
            htAppConfig = ConvertDataTableToHashTable(SqlHelper.ExecuteDataset(strConnection, CommandType.Text, strSQL).Tables(0))

            ' Get data about carcass the table.
            strSQL = "SELECT dbo.[KILL].*, dbo.LOT.*, dbo.GRADE.fldSexCode " _
                & "FROM  dbo.[KILL] INNER JOIN dbo.LOT ON dbo.[KILL].fldLotID = dbo.LOT.fldLotID " _
                    & "INNER JOIN dbo.GRADE ON dbo.[KILL].fldGradeCode = dbo.GRADE.fldGradeCode " _
                & "WHERE (dbo.[KILL].fldKillNumber = " & lngKillNumber & ")"
            ' The inner join to GRADE means a kill whose fldGradeCode has no GRADE row returns no
            ' rows. Reading Rows(0) below then throws, and the error is rethrown to the caller.
            datData = SqlHelper.ExecuteDataset(strConnection, CommandType.Text, strSQL)

            ' Columns 1 and 19 take the last four characters of the LicensedEstMo config value as
            ' an integer; for example, "1234567" gives 4567. Column 2 is the kill date formatted
            ' as yyyyMMdd.
            inputTemp.Tables(0).Rows(0).Item(0) = CStr(datData.Tables(0).Rows(0).Item("fldMSADNABarcode"))
            'Last 4 non-space digits of licensed establishment number on meat
            inputTemp.Tables(0).Rows(0).Item(1) = CInt(Right(CStr(htAppConfig.Item("LicensedEstMo")), 4))
            'Kill date, number, CSCW
            inputTemp.Tables(0).Rows(0).Item(2) = Format(datData.Tables(0).Rows(0).Item("fldKillDate"), "yyyyMMdd")
            inputTemp.Tables(0).Rows(0).Item(3) = CStr(datData.Tables(0).Rows(0).Item("fldBodyNo"))

            ' gets the producer license number for the kill.
            lngProducerLicenseNo = GetProducerMSALicenseNo(datData.Tables(0).Rows(0).Item("fldProducerID"))
            ' A producer with no licence number, or a failed lookup, writes "0" here.
            inputTemp.Tables(0).Rows(0).Item(4) = lngProducerLicenseNo.ToString 'Producer's vendor number
            inputTemp.Tables(0).Rows(0).Item(5) = "" ' "Abbreviated kill no." 
            inputTemp.Tables(0).Rows(0).Item(6) = 0
            inputTemp.Tables(0).Rows(0).Item(7) = "" ' "Producer Name" 
            ' An operator with no grader code writes an empty string.
            inputTemp.Tables(0).Rows(0).Item(8) = GetMSAGraderCode(intCurrentUser) 'Grader's id
            ' Columns 9 to 11 are stamped at write time rather than from the kill. "Hmm" has no
            ' leading zero on the hour, so 09:05 becomes "905" and 14:30 becomes "1430".
            inputTemp.Tables(0).Rows(0).Item(9) = Format(Now, "yyyyMMdd")
            inputTemp.Tables(0).Rows(0).Item(10) = Format(Now, "Hmm")
            inputTemp.Tables(0).Rows(0).Item(11) = Format(Now, "Hmm")
            ' Columns 12 to 14, 28 to 30 and the others without CStr are copied as raw database
            ' values, so a null becomes an empty field in the CSV.
            inputTemp.Tables(0).Rows(0).Item(12) = datData.Tables(0).Rows(0).Item("fldMSAHungMethod")
            inputTemp.Tables(0).Rows(0).Item(13) = datData.Tables(0).Rows(0).Item("fldMSAHGPStatus")
            inputTemp.Tables(0).Rows(0).Item(14) = datData.Tables(0).Rows(0).Item("fldSexCode")
            inputTemp.Tables(0).Rows(0).Item(15) = CStr(datData.Tables(0).Rows(0).Item("fldKillDentition"))
            ' Side weights and total weight are rounded to one decimal, for example 245.26 becomes
            ' "245.3".
            inputTemp.Tables(0).Rows(0).Item(16) = Format(datData.Tables(0).Rows(0).Item("fldKillLeftSideWeight"), "0.0")
            inputTemp.Tables(0).Rows(0).Item(17) = Format(datData.Tables(0).Rows(0).Item("fldKillRightSideWeight"), "0.0")
            inputTemp.Tables(0).Rows(0).Item(18) = Format(datData.Tables(0).Rows(0).Item("fldKillWeight"), "0.0")
            inputTemp.Tables(0).Rows(0).Item(19) = CInt(Right(CStr(htAppConfig.Item("LicensedEstMo")), 4))
            inputTemp.Tables(0).Rows(0).Item(20) = "MSA"
            inputTemp.Tables(0).Rows(0).Item(21) = "2005"
            inputTemp.Tables(0).Rows(0).Item(22) = "" 'Abbreviated kill number
            inputTemp.Tables(0).Rows(0).Item(23) = CStr(datData.Tables(0).Rows(0).Item("fldLotNumber"))
            inputTemp.Tables(0).Rows(0).Item(24) = CStr(datData.Tables(0).Rows(0).Item("fldMSABreedPerc")) ' Breed %
            inputTemp.Tables(0).Rows(0).Item(25) = CStr(datData.Tables(0).Rows(0).Item("fldMSAHumpHeight"))
            inputTemp.Tables(0).Rows(0).Item(26) = CStr(datData.Tables(0).Rows(0).Item("fldMSAEMA")) '“EMA”
            inputTemp.Tables(0).Rows(0).Item(27) = CStr(datData.Tables(0).Rows(0).Item("fldMSAOSS"))
            inputTemp.Tables(0).Rows(0).Item(28) = datData.Tables(0).Rows(0).Item("fldMSAAUSMB") '“AusMB”
            inputTemp.Tables(0).Rows(0).Item(29) = datData.Tables(0).Rows(0).Item("fldMSAMB") '“MB”
            inputTemp.Tables(0).Rows(0).Item(30) = datData.Tables(0).Rows(0).Item("fldMSAMeatColour")
            inputTemp.Tables(0).Rows(0).Item(31) = CStr(datData.Tables(0).Rows(0).Item("fldMSAFatColour"))
            inputTemp.Tables(0).Rows(0).Item(32) = CStr(datData.Tables(0).Rows(0).Item("fldMSARibFat")) '“FatDepth”
            inputTemp.Tables(0).Rows(0).Item(33) = CStr(datData.Tables(0).Rows(0).Item("fldMSAPHU"))
            inputTemp.Tables(0).Rows(0).Item(34) = CStr(datData.Tables(0).Rows(0).Item("fldMSALoinTemp")) '"LoinTemp"
            ' Columns 35 to 37 turn the stored bit into "0" or "1". Any nonzero value gives "1".
            inputTemp.Tables(0).Rows(0).Item(35) = IIf(datData.Tables(0).Rows(0).Item("fldMSAMilkFedVealer") = 0, "0", "1") '"Milkfed"
            inputTemp.Tables(0).Rows(0).Item(36) = IIf(datData.Tables(0).Rows(0).Item("fldMSARinseFlush") = 0, "0", "1")
            inputTemp.Tables(0).Rows(0).Item(37) = IIf(datData.Tables(0).Rows(0).Item("fldMSASaleyard") = 0, "0", "1") '"Saleyard"
            inputTemp.Tables(0).Rows(0).Item(38) = CStr(datData.Tables(0).Rows(0).Item("fldMSARib")) '"Rib"
            inputTemp.Tables(0).Rows(0).Item(39) = CStr(datData.Tables(0).Rows(0).Item("fldMSAGradeCode")) '"Grade"

            ' Close connection.
            objConnection.Close()
            ' The Jet connection is closed before WriteCSV deletes and recreates the file in the
            ' same folder.
            objConnection.Dispose()

            ' If an earlier step throws, this is skipped, any InputFile.csv from a previous run
            ' stays in place, and the error goes on to the caller.
            WriteCSV(inputTemp, strConstMSAGradingPath & "\" & strMSAGradingInputFile)

        Catch ex As Exception
            ' Return Error
            LogException(ex, "SaveMSABoningDataForGrading")
            ' The connection is closed only if it reached the open state, so a failure in Open
            ' itself skips the close.
            If objConnection.State = ConnectionState.Open Then objConnection.Close()
            ' The caller must not grade a previous kill's input file.
            Throw

        End Try


    End Function
    ''' <summary>
    ''' Reads InputFile.csv back through the Jet text driver after the grader has run, removes the
    ''' side files, and returns column 6 of the requested row. An empty value gives "99". Any
    ''' failure, including a missing row, is logged and the function returns Nothing.
    ''' </summary>
    Public Function GetMSABoningGroupfromOutputHotFile(intRecordNumber As Integer) As String

        Dim objConnection As New OleDbConnection
        Try

            'Connection to open files with
            Dim strInputFile As String
            Dim strSQL As String

            'Create constant string for open strings.

            strInputFile = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strConstMSAGradingPath & ";Extended Properties=Text;"

            ' The result is read from the same file name that was written as input, so the grader
            ' is expected to have written its results into that file.
            strSQL = "Select * from " & strMSAGradingInputFile
            objConnection.ConnectionString = strInputFile
            objConnection.Open()

            'Create an db adapter to populate output file.
            Dim objCommand As OleDbDataAdapter = New OleDbDataAdapter(strSQL, objConnection)
            ' This runs the select once on its own. Fill below runs it again to load the rows.
            objCommand.SelectCommand.ExecuteNonQuery()
            Dim strTempBoningGroup As String
            'Create a table for storing the data
            Dim OutputTable As DataSet = New DataSet("TextFiles")
            'Fill the output file with the data
            objCommand.Fill(OutputTable, "TextFile")
            'Close connection
            objConnection.Close()

            'delete redundent files
            strTempBoningGroup = Mid(strMSAGradingInputFile, 1, (Len(strMSAGradingInputFile) - 8)) & "cold.txt"
            ' The name is "InputFile.csv" minus its last eight characters, which is "Input", plus
            ' "cold.txt". With no folder in front, File.Exists and Kill resolve these names and
            ' InputFile.csv against the process's current directory, not the grading folder.
            If File.Exists(strTempBoningGroup) Then Kill(strTempBoningGroup)

            ' Same construction as above, giving "Inputhot.txt".
            strTempBoningGroup = Mid(strMSAGradingInputFile, 1, (Len(strMSAGradingInputFile) - 8)) & "hot.txt"
            If File.Exists(strTempBoningGroup) Then Kill(strTempBoningGroup)

            ' The deletes run before column 6 is read, but the rows are already held in
            ' OutputTable, so removing the file does not affect the result.
            If File.Exists(strMSAGradingInputFile) Then Kill(strMSAGradingInputFile)

            ' A row index past the end, or a null in column 6, throws here and the function
            ' returns Nothing.
            strTempBoningGroup = CStr(OutputTable.Tables(0).Rows(intRecordNumber).Item(6))

            ' An empty grader result is reported as group "99", the same value
            ' CheckCarcassMSAGradable writes for a failed carcass.
            If strTempBoningGroup = "" Then GetMSABoningGroupfromOutputHotFile = "99" : Exit Function

            'Set strValue = the value from the outputfile table row passed to the function
            GetMSABoningGroupfromOutputHotFile = strTempBoningGroup


        Catch ex As Exception
            ' Return Error
            LogException(ex, "GetMSABoningGroupfromOutputHotFile")
            If objConnection.State = ConnectionState.Open Then objConnection.Close()

        End Try


    End Function
    ''' <summary>
    ''' Returns a new config table but does not assign it to htAppConfig. Callers that need the
    ''' shared copy must store the result themselves.
    ''' </summary>
    Public Function GetApplicationConfigHashTable() As Hashtable

        ' PURPOSE    :  To return a configuration file hashtable from the database.
        ' DESCRIPTION:  Create an application config file hash table from the database.

        Dim strSQL As String
        Dim strConnection As String

        Try

            strConnection = My.Settings.ConnectionString

            ' Get Application Config
            strSQL = "SELECT fldConfigKey AS [Key], fldConfigValue AS Value FROM dbo.CONFIG"
            ' The query aliases the columns to Key and Value, the names
            ' ConvertDataTableToHashTable reads.
            GetApplicationConfigHashTable = ConvertDataTableToHashTable(SqlHelper.ExecuteDataset(strConnection, CommandType.Text, strSQL).Tables(0))

        Catch ex As Exception
            ' Return Error
            LogException(ex, "GetApplicationConfigHashTable")
        End Try
    End Function
    ''' <summary>
    ''' Copies a two-column Key/Value table into a Hashtable. A duplicate or null key makes Add
    ''' throw, and the function then logs and returns Nothing, not a partial table.
    ''' </summary>
    Public Function ConvertDataTableToHashTable(dt As DataTable) As Hashtable

        Try

            Dim htData As New Hashtable

            For Each objRow As DataRow In dt.Rows
                ' Values keep their database types, so callers convert with CInt, CSng or UCase as
                ' needed.
                htData.Add(objRow("Key"), objRow("Value"))
            Next

            ConvertDataTableToHashTable = htData

        Catch ex As Exception
            ' Return Error
            LogException(ex, "ConvertDataTableToHashTable")
        End Try


    End Function
    ''' <summary>
    ''' Returns the producer's MSA licence number, or 0 when there is no row, the value is null or
    ''' the lookup fails. The result is an Integer even though the ID passed in is a Long.
    ''' </summary>
    Public Function GetProducerMSALicenseNo(lngProducerID As Long) As Integer

        Dim datData As DataSet


        Try

            GetProducerMSALicenseNo = 0

            datData = ReturnSQLDatabaseTableDataset("SELECT  dbo.PRODUCER.fldProducerMSALicenseNumber " _
                                                    & "FROM dbo.PRODUCER WHERE (fldProducerID = " & lngProducerID & ")")

            If datData.Tables(0).Rows.Count > 0 Then
                ' The stored value is converted to Integer on assignment, so a non-numeric licence
                ' number throws and the function returns 0.
                If Not IsDBNull(datData.Tables(0).Rows(0).Item(0)) Then GetProducerMSALicenseNo = datData.Tables(0).Rows(0).Item(0)
            End If
            Exit Function

        Catch ex As Exception
            ' Return Error
            LogException(ex, "GetProducerMSALicenseNo")
        Finally
            datData.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the operator's grader code, or an empty string when there is no row, the value is
    ''' null or the query fails.
    ''' </summary>
    Public Function GetMSAGraderCode(intOperatorCode As Integer) As String

        Dim datData As DataSet


        Try

            GetMSAGraderCode = ""

            datData = ReturnSQLDatabaseTableDataset("SELECT fldOperatorMSAGraderCode FROM dbo.OPERATOR WHERE (fldOperatorCode = " & intOperatorCode & ")")

            If datData.Tables(0).Rows.Count > 0 Then
                If Not IsDBNull(datData.Tables(0).Rows(0).Item(0)) Then GetMSAGraderCode = datData.Tables(0).Rows(0).Item(0)
            End If

            Exit Function


        Catch ex As Exception
            ' Return Error
            LogException(ex, "GetMSAGraderCode")
        Finally
            datData.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the lot's producer ID, or 0 when there is no row, the value is null or the query
    ''' fails.
    ''' </summary>
    Public Function GetLotProducerID(lngLotID As Long) As Long

        Dim datMSACarcassData As DataSet


        Try

            GetLotProducerID = 0

            datMSACarcassData = ReturnSQLDatabaseTableDataset("SELECT dbo.LOT.fldProducerID FROM dbo.LOT " _
                                                    & "WHERE (fldLotID = " & lngLotID & ")")

            If datMSACarcassData.Tables(0).Rows.Count > 0 Then
                If Not IsDBNull(datMSACarcassData.Tables(0).Rows(0).Item(0)) Then GetLotProducerID = datMSACarcassData.Tables(0).Rows(0).Item(0)
            End If

            Exit Function


        Catch ex As Exception
            ' Return Error
            LogException(ex, "GetLotProducerID")
        Finally
            datMSACarcassData.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Runs the in-code scoring for one kill and then applies the gradability and company checks.
    ''' The boning group first comes from MSAGradeBasedOnValues, which stores it on KILL, and is
    ''' read back here. A gradable carcass keeps a company-adjusted group and has its reason code
    ''' reset to 0. Otherwise the maximum boning group is stored and the reason codes built up so
    ''' far are kept. htAppConfig must already be loaded. The group string is converted to the
    ''' Integer result on return.
    ''' </summary>
    Public Function MSAGrade(lngKillNumber As Long) As Integer

        ' PURPOSE    :  Grades a carcass and stores its boning group and grade code reason.

        Dim datData As DataSet
        Dim strGradeCodeList As String
        Dim strBoningGroup As String

        Dim vEpbi As Object ' IN VARIANT - Percentage Purebred importance
        Dim vSex As Object ' IN VARIANT (Catchable) - Sex criteria
        Dim vHGP As Object ' IN VARIANT - Hormonal growth promotant
        Dim vMFV As Object ' IN VARIANT - Milk fed vealer
        Dim vSaleYard As Object ' IN VARIANT - Saleyard category
        Dim vRinseFlush As Object ' IN VARIANT - Rinse/flush
        Dim vHSCW As Object ' IN VARIANT - Hot Standard Carcass Weight
        Dim vHang As Object ' IN VARIANT - Hanging method category
        Dim vHump As Object ' IN VARIANT - Hump height
        Dim vUoss As Object ' IN VARIANT - Ultrasound OSS
        Dim vUmb As Object ' IN VARIANT - Ultrasound MB
        Dim vRibFat As Object ' IN VARIANT - Carcass rib fat
        Dim vUpH As Object ' IN VARIANT - Carcass PH at 24 hours
        Dim vUtemp As Object ' IN VARIANT - Carcass temperature at 24 hours
        Dim vDaysAged As Object ' IN VARIANT (Catchable) - Days aged

        Try

            ' Get Kill Grade Code.
            strGradeCodeList = GetKillGradeCode(lngKillNumber)

            ' Get Values for grading.
            datData = ReturnSQLDatabaseTableDataset("SELECT dbo.[KILL].*, dbo.LOT.fldLotNumber, dbo.LOT.fldMSANo, dbo.LOT.fldMSABreedPerc, " _
                                                    & "dbo.LOT.fldMSAHGPStatus, dbo.LOT.fldMSARinseFlush, dbo.LOT.fldMSAMilkFedVealer, " _
                                                    & "dbo.LOT.fldMSAHungMethod, dbo.LOT.fldMSASaleyard, dbo.[KILL].fldKillSex " _
                                                    & "FROM dbo.GRADE INNER JOIN dbo.[KILL] ON dbo.GRADE.fldGradeCode = dbo.[KILL].fldGradeCode " _
                                                    & "INNER JOIN dbo.LOT ON dbo.[KILL].fldLotID = dbo.LOT.fldLotID " _
                                                    & "WHERE (dbo.[KILL].fldKillNumber = " & lngKillNumber & ")")

            ' Get Parameters for boning group from kill and lot details.
            vEpbi = datData.Tables(0).Rows(0).Item("fldMSABreedPerc")
            ' The LOT columns are selected by name, but KILL.* comes first, so any column present
            ' in both tables is read from the first match.
            vSex = datData.Tables(0).Rows(0).Item("fldKillSex") '"Sex"
            ' Bit columns become "N" or "Y", the flags MSAGradeBasedOnValues tests with UCase. Any
            ' nonzero value counts as "Y".
            vHGP = IIf(datData.Tables(0).Rows(0).Item("fldMSAHGPStatus") = 0, "N", "Y")
            vMFV = IIf(datData.Tables(0).Rows(0).Item("fldMSAMilkFedVealer") = 0, "N", "Y") '"Milkfed"
            vSaleYard = IIf(datData.Tables(0).Rows(0).Item("fldMSASaleyard") = 0, "N", "Y") '"Saleyard"
            vRinseFlush = IIf(datData.Tables(0).Rows(0).Item("fldMSARinseFlush") = 0, "N", "Y")
            vHSCW = datData.Tables(0).Rows(0).Item("fldKillWeight") '"HSCW"
            vHang = datData.Tables(0).Rows(0).Item("fldMSAHungMethod") '"Hang"
            vHump = datData.Tables(0).Rows(0).Item("fldMSAHumpHeight") '"HumpCold"
            vUoss = datData.Tables(0).Rows(0).Item("fldMSAOSS") '"OSSCold"
            vUmb = datData.Tables(0).Rows(0).Item("fldMSAMB") '"MSAMB"
            vRibFat = datData.Tables(0).Rows(0).Item("fldMSARibFat")
            vUpH = datData.Tables(0).Rows(0).Item("fldMSAPHU")
            ' Loin temperature is rounded to one decimal before scoring, for example 6.84 becomes
            ' 6.8.
            vUtemp = CDec(Format(datData.Tables(0).Rows(0).Item("fldMSALoinTemp"), "0.0"))
            vDaysAged = 5

            ' Get grading score of carcass.
            MSAGradeBasedOnValues(vEpbi, vSex, vHGP, vMFV, vSaleYard, vRinseFlush, vHSCW, vHang, vHump,
                                  vUoss, vUmb, vRibFat, vUpH, vUtemp, vDaysAged, lngKillNumber)

            ' Get the boning group stored for the kill.
            strBoningGroup = GetKillBoningGroup(lngKillNumber)

            ' This call can write reason codes and group "99" for the kill. It also returns False
            ' when the kill already has a nonzero grade code, because it then writes "99", but the
            ' True/False result still depends only on the temperature, pH and fat checks.
            If CheckCarcassMSAGradable(lngKillNumber) Then

                ' The group read back is the integer from CalculateBoningGroup stored as text, for
                ' example "3". The company check reformats it, for example to "03", or replaces it
                ' with the maximum group.
                strBoningGroup = GetCompanySpecBoningGroup(strBoningGroup, lngKillNumber)
                UpdateMSABoningGroup(lngKillNumber, strBoningGroup)
                ' A gradable carcass has its reason code reset to 0, which clears any digits
                ' written earlier.
                strGradeCodeList = "0"
                ' Make sure that the current kill has a nil grade.
                UpdateMSAGroupCodeReason(lngKillNumber, strGradeCodeList)

            Else
                ' Return MaxBoning group.
                Dim intBoningGroup2 As Integer = GetMSAMaxBoningGroup()

                ' Return MaxBoning group as string.
                strBoningGroup = intBoningGroup2.ToString

                ' Update Kill grade file with boning group.
                UpdateMSABoningGroup(lngKillNumber, strBoningGroup)

                ' The grade code is read again because CheckCarcassMSAGradable may have appended
                ' reason digits since the first read.
                strGradeCodeList = GetKillGradeCode(lngKillNumber)

                ' Update kill with grade code reason.
                UpdateMSAGroupCodeReason(lngKillNumber, strGradeCodeList)

            End If

            ' The stored group string is converted to the Integer result, so "03" returns 3.
            MSAGrade = CStr(strBoningGroup)

        Catch ex As Exception
            ' Return Error
            LogException(ex, "MSAGrade")
        End Try
    End Function
    ''' <summary>
    ''' Returns the stored boning group as text, or an empty string when there is no row, the value
    ''' is null or the query fails.
    ''' </summary>
    Public Function GetKillBoningGroup(lngKillNumber As Long) As String

        Dim datBoningGroup As DataSet


        Try

            GetKillBoningGroup = ""

            datBoningGroup = ReturnSQLDatabaseTableDataset("SELECT fldMSABoningGroup FROM dbo.[KILL] " _
                                                           & "WHERE (dbo.[KILL].fldKillNumber = " & lngKillNumber & ")")

            If datBoningGroup.Tables(0).Rows.Count > 0 Then
                ' The null test comes first, so ConvertNullToEmptyString only sees non-null values
                ' here and works as a plain CStr.
                If Not IsDBNull(datBoningGroup.Tables(0).Rows(0).Item(0)) Then _
                    GetKillBoningGroup = ConvertNullToEmptyString(datBoningGroup.Tables(0).Rows(0).Item(0))
            End If

            Exit Function


        Catch ex As Exception
            ' Return Error
            LogException(ex, "GetKillBoningGroup")
        Finally
            datBoningGroup.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Keeps the computed group when it is at or below the MSAMaxBoningGroup config value, padded
    ''' to two digits (3 becomes "03"). Above that limit, a tenderstretch-hung kill ("TX") can still
    ''' keep a group up to 10. Any other case gets the maximum from MSABoning, returned without
    ''' padding (9 stays "9"). An empty or non-numeric group throws in CInt, and the function logs
    ''' and returns Nothing.
    ''' </summary>
    Private Function GetCompanySpecBoningGroup(strBoningGroup As String, lngKillNumber As Long) As String

        Try

            ' Get the maximum boning group.

            If CInt(htAppConfig.Item("MSAMaxBoningGroup")) >= CInt(strBoningGroup) Then

                ' Use the boning group calculated earlier.
                GetCompanySpecBoningGroup = Format(CInt(strBoningGroup), "00")
            Else

                ' VB's And does not short-circuit, so the hung-method query runs even when the
                ' group is above 10.
                If CheckKillLotTenderStretch(lngKillNumber) And 10 >= CInt(strBoningGroup) Then


                    ' Use the boning group calculated earlier.
                    GetCompanySpecBoningGroup = Format(CInt(strBoningGroup), "00")

                Else

                    ' Return MaxBoning group.
                    Dim intBoningGroup2 As Integer = GetMSAMaxBoningGroup()

                    ' Return MaxBoning group as string.
                    GetCompanySpecBoningGroup = intBoningGroup2.ToString

                End If


            End If

        Catch ex As Exception
            ' Return Error
            LogException(ex, "GetCompanySpecBoningGroup")
        End Try


    End Function
    ''' <summary>
    ''' Returns True only when the kill's lot has hung method "TX". A missing kill throws at Rows(0)
    ''' and the function logs and returns False.
    ''' </summary>
    Public Function CheckKillLotTenderStretch(lngKillNumber As Long) As Boolean

        Try

            Dim datData As New DataSet

            CheckKillLotTenderStretch = False

            ' Get Hang method for the carcass to be checked.
            datData = ReturnSQLDatabaseTableDataset("SELECT dbo.Lot.fldMSAHungMethod " _
                                                    & "FROM dbo.[KILL] INNER JOIN dbo.Lot ON dbo.[KILL].fldLotID = dbo.Lot.fldLotID " _
                                                    & " WHERE (dbo.[KILL].fldKillNumber = " & lngKillNumber & ")")

            ' Test fldMSAHungMethod = "TX"
            If datData.Tables(0).Rows(0).Item("fldMSAHungMethod") = "TX" Then
                ' The comparison is exact, so lower-case "tx" is not treated as tenderstretch
                ' here, while MSAGradeBasedOnValues applies UCase to the same value.
                CheckKillLotTenderStretch = True
            Else
                CheckKillLotTenderStretch = False
            End If

        Catch ex As Exception
            ' Return Error
            LogException(ex, "CheckKillLotTenderStretch")
        End Try

    End Function
    ''' <summary>
    ''' Starts from True and clears it on each failed check. Loin temperature above MSAMaxTemp fails
    ''' with no reason code, pH above MSAMaxPH appends reason 4, and fat below MSAMinFat appends
    ''' reason 1. Fat is measured by fldKillFatScore when MSAUseP8 is "TRUE" and by fldMSARibFat
    ''' otherwise. For example, pH 5.9 against a limit of 5.7 appends 4 and makes the function
    ''' return False.
    ''' </summary>
    Private Function CheckCarcassMSAGradable(lngKillNumber As Long) As Boolean

        Try
            Dim datData As DataSet = New DataSet

            ' Assume that carcass is gradeable.
            CheckCarcassMSAGradable = True

            ' Get Kill data.
            datData = ReturnSQLDatabaseTableDataset("SELECT * FROM [KILL] WHERE (fldKillNumber = " & lngKillNumber & ")")

            ' A kill with no row is not gradable and gets no reason code, but it still has "99"
            ' written below.
            If datData.Tables(0).Rows.Count > 0 Then

                ' Check Temperature of Carcass.
                If datData.Tables(0).Rows(0).Item("fldMSALoinTemp") > CSng(htAppConfig.Item("MSAMaxTemp")) Then CheckCarcassMSAGradable = False

                ' Check pH of Carcass.
                If datData.Tables(0).Rows(0).Item("fldMSAPHU") > CSng(htAppConfig.Item("MSAMaxPH")) Then CheckCarcassMSAGradable = False : UpdateMSAGroupCodeReason(lngKillNumber, 4)

                ' Checking Fat for MSA.
                ' Check if P8 is to be utilised in calculation of fat cover.
                If UCase(htAppConfig.Item("MSAUseP8")) = "TRUE" Then
                    ' Fail carcass if fat score is below minimum.
                    If datData.Tables(0).Rows(0).Item("fldKillFatScore") < CInt(htAppConfig.Item("MSAMinFat")) Then CheckCarcassMSAGradable = False : UpdateMSAGroupCodeReason(lngKillNumber, 1)
                Else
                    ' Fail carcass if rib fat is below minimum.
                    If datData.Tables(0).Rows(0).Item("fldMSARibFat") < CInt(htAppConfig.Item("MSAMinFat")) Then CheckCarcassMSAGradable = False : UpdateMSAGroupCodeReason(lngKillNumber, 1)
                End If

            Else
                ' This result feeds the "99" test below. Because the htAppConfig reads above are
                ' outside any null check, an unloaded config throws before this point, and the
                ' function logs and returns False.
                CheckCarcassMSAGradable = False

            End If

            ' carcass failed gets 99 code
            If CheckCarcassMSAGradable = False Or GetKillGradeCode(lngKillNumber) > 0 Then
                ' The grade code is read after the reason updates above, so a reason just appended
                ' also triggers "99". So does any earlier nonzero code, even when every check
                ' passed.
                UpdateMSABoningGroup(lngKillNumber, "99")
            End If
            ' Disposal is skipped if an earlier step throws, since it is not in a Finally block.
            datData.Dispose()

        Catch ex As Exception
            ' Return Error
            LogException(ex, "CheckCarcassMSAGradable")
        End Try

    End Function
    ''' <summary>
    ''' Keeps the reason codes for a kill as a string of decimal digits stored as an integer. Zero
    ''' clears the stored value, and any other code is appended unless its digits already appear in
    ''' the stored value. For example, stored 1 plus new 4 gives "14" and is stored as 14; stored 0
    ''' plus new 4 gives "04", stored as 4; stored 14 plus new 4 changes nothing.
    ''' </summary>
    Public Sub UpdateMSAGroupCodeReason(lngKillNumber As Long, intGradeCode As Integer)

        Dim strSQL As String
        Dim strConnection As String
        Dim intOriginalGradeCode As Integer

        Try

            strConnection = My.Settings.ConnectionString


            ' A code containing the digit 5 is handled first. Every 5 is removed and the result is
            ' written straight over the stored value.
            If InStr(intGradeCode.ToString, "5") > 0 Then


                ' For example, 45 becomes 4 and replaces the stored code. The append check below
                ' then finds 4 already present, so stored 1 plus 45 ends as 4. A code made only of
                ' 5s becomes an empty string, CInt throws, and the call is logged without any
                ' update.
                intGradeCode = CInt(Replace(intGradeCode.ToString, "5", ""))
                ' Create SQL String.
                strSQL = "UPDATE [KILL] SET fldMSAGradeCode = " & intGradeCode _
                                        & " WHERE ([KILL].fldKillNumber = " & lngKillNumber & ")"

                ' Run update query against the KILL table.
                SqlHelper.ExecuteNonQuery(strConnection, CommandType.Text, strSQL)


            End If


            ' Test if the grade code is zero.
            If intGradeCode = 0 Then

                ' Create SQL String.
                strSQL = "UPDATE [KILL] SET fldMSAGradeCode = " & intGradeCode _
                                        & " WHERE ([KILL].fldKillNumber = " & lngKillNumber & ")"

                ' Run update query against the KILL table.
                SqlHelper.ExecuteNonQuery(strConnection, CommandType.Text, strSQL)


            Else


                ' Get MSA Grade
                intOriginalGradeCode = GetKillGradeCode(lngKillNumber)

                ' Test if the number exists in the original code list.
                If InStr(intOriginalGradeCode.ToString, intGradeCode.ToString) <= 0 Then

                    ' Create SQL String.
                    strSQL = "UPDATE [KILL] SET fldMSAGradeCode = " & CInt(intOriginalGradeCode.ToString _
                                            & intGradeCode.ToString) & " WHERE ([KILL].fldKillNumber = " _
                                            & lngKillNumber & ")"

                    ' Run update query against the KILL table.
                    SqlHelper.ExecuteNonQuery(strConnection, CommandType.Text, strSQL)

                End If

            End If


            ' Exit Sub inside the Try has no cleanup to skip here, and the Catch only logs, so the
            ' caller never learns of a failed update.
            Exit Sub

        Catch ex As Exception
            ' Return Error
            LogException(ex, "UpdateMSAGroupCodeReason")
        End Try

    End Sub
    ''' <summary>
    ''' Loads coefficient tables, builds one carcass-wide score, adjusts it per muscle, and turns it
    ''' into star-based scores for each of forty muscles and eight cooking methods in the shared
    ''' MSACutScores. It then finds the boning group, stores it on KILL for lngKillNumber, and
    ''' returns the scores keyed by muscle and method plus a "BoningGroup" entry. vDaysAged does not
    ''' enter the calculation. On any failure it logs and returns Nothing.
    ''' </summary>
    Public Function MSAGradeBasedOnValues(vEpbi As Object, vSex As Object, vHGP As Object, vMFV As Object, vSaleYard As Object,
                                          vRinseFlush As Object, vHSCW As Object, vHang As Object, vHump As Object,
                                          vUoss As Object, vUmb As Object, vRibFat As Object, vUpH As Object,
                                          vUtemp As Object, vDaysAged As Object, lngKillNumber As Long) As Hashtable

        ' PURPOSE    :  Scores every muscle of a carcass from its MSA measurements and works out its boning group.

        Dim dblDay As Double
        Dim intHang As Integer
        Dim ossc As Double
        Dim intStarsDay5 As Integer
        Dim intStarsDay60 As Integer
        Dim dblStarCutOff As Double

        Try

            Dim datData As DataSet
            Dim blnMSAOverride As Boolean = False
            Dim blnMSARibFatOverride As Boolean = False
            Dim cnt As Long ' Variable used for iterating through arrays
            Dim intOssIndex As Integer
            Dim intMuscle As Integer
            Dim listItem As Integer

            Dim bleachMSA(40) As String
            ' Row index is the hanging method minus 1 (AT, TC, TS, TL, TX), one column per muscle.
            ' These values are added once to each muscle's score.
            Dim mUnbleached(5, 40) As Double
            ' Same layout as mUnbleached, from the ...A columns. These values are multiplied by
            ' the ageing term from LiveMaturityDays when scoring, and row 0 also feeds the HGP
            ' term.
            Dim mBleached(5, 40) As Double
            ' Despite the name, this holds fldMSAMuscleEPBI and is used as the per-muscle breed
            ' coefficient multiplied by epbi.
            Dim DressingPercentage(40) As Double
            ' Holds fldMSAMuscleUOSS and is used as the per-muscle multiplier of the ossification
            ' term iss.
            Dim MaximumPurebredEffect(40) As Double
            ' Holds fldMSAMuscleUMB and is used as the per-muscle multiplier of marbling above
            ' 260.
            Dim OSSEffect(40) As Double
            Dim SexAdjustment(40) As Double
            ' Holds fldMSAMuscleMFV and is added to a muscle's score only for milk-fed vealers.
            Dim MuscleClass(40) As Double
            ' Holds fldMSAMuscleHGPC and scales growthEffect in the HGP terms.
            Dim ShoulderClass(40) As Double
            ' Row 0 holds ossification scores and row 1 the matching OSSC values that ossc is
            ' looked up from. Only 51 entries in each row are filled and searched.
            Dim iUoss(2, 51) As Double
            Dim sBases(8) As String
            ' Base coefficient per cooking method and muscle. A value of 0 or less means the
            ' muscle is not scored for that method, and its MSACutScores cell stays cleared.
            Dim mxBases(8, 40) As Double
            ' Ageing factor per day. Index 4 is used for day 5 and index 59 for day 60; the day
            ' search also walks indexes 59 down to 0.
            Dim LiveMaturityDays(60) As Double

            Dim eval As Double
            Dim bleach As Double
            Dim pint As Double
            Dim pH As Double
            Dim evalPHU As Double
            Dim mbAdj As Double
            Dim vEpbi1 As Double
            Dim vHump1 As Double
            Dim epbi As Double
            Dim breedAdj As Double
            Dim adjDays As Double
            Dim sex As Double
            Dim iss As Double
            Dim ossAdj As Double
            Dim hgp As Double
            Dim growthEffect As Double
            Dim evalHGP As Double
            Dim evalHGPTwo As Double

            ' Carcass score adjusted for each muscle, before the cooking method base is applied.
            Dim evalMuscle(40) As Double
            ' Per-muscle HGP multiplier for the base coefficient. It equals 1 plus growthEffect
            ' times the muscle's shoulder value.
            Dim evalHGPArray(40) As Double
            ' Per-muscle ageing slope from HGP. It is zero whenever hgp is 0.
            Dim evalCarcass(40) As Double

            ' MSACutScores and htMuscleScores are shared by every request, so one grading at
            ' a time fills and reads them.
            SyncLock MSACutScores
                ' Clear MSA Score to search against.
                ClearMSACutScores()

                ' Load MSA Muscle Codes into array.
                datData = ReturnSQLDatabaseTableDataset("SELECT TOP 100 PERCENT dbo.MSAMUSCLE.* FROM dbo.MSAMUSCLE ORDER BY fldMSAMuscleIndex")

                ' The muscle query must return at least 40 rows ordered by fldMSAMuscleIndex. The
                ' order decides which column of MSACutScores each muscle occupies, and fewer rows
                ' make Rows(cnt - 1) throw.
                For cnt = 1 To 40

                    mUnbleached(0, cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleATH")
                    mUnbleached(1, cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleTCH")
                    mUnbleached(2, cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleTSH")
                    mUnbleached(3, cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleTLH")
                    mUnbleached(4, cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleTXH")
                    mBleached(0, cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleATA")
                    mBleached(1, cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleTCA")
                    mBleached(2, cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleTSA")
                    mBleached(3, cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleTLA")
                    mBleached(4, cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleTXA")
                    ' The muscle code is later used as the MSABONINGDATA lookup key and as the
                    ' prefix of each hashtable key.
                    bleachMSA(cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleCode")
                    DressingPercentage(cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleEPBI")
                    MaximumPurebredEffect(cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleUOSS")
                    OSSEffect(cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleUMB")
                    SexAdjustment(cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleSEX")
                    MuscleClass(cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleMFV")
                    ShoulderClass(cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleHGPC")
                    mxBases(0, cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleBaseGRL")
                    mxBases(1, cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleBaseRST")
                    mxBases(2, cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleBaseSFR")
                    mxBases(3, cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleBaseTSL")
                    mxBases(4, cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleBaseSCT")
                    mxBases(5, cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleBaseCRN")
                    mxBases(6, cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleBaseSSB")
                    mxBases(7, cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAMuscleBaseYAK")

                Next cnt

                ' Fill UOSS and OSSC array.
                datData = ReturnSQLDatabaseTableDataset("SELECT dbo.MSAUOSS.* FROM dbo.MSAUOSS")

                ' MSAUOSS must have at least 51 rows. No ORDER BY is used, and the lookup below
                ' matches by value, so row order only matters when a value repeats.
                For cnt = 1 To 51
                    iUoss(0, cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAUOSS")
                    iUoss(1, cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAOSSC")
                Next cnt

                ' Load Adjusted days.
                datData = ReturnSQLDatabaseTableDataset("SELECT dbo.MSAADJDAYS.* FROM dbo.MSAADJDAYS")

                ' MSAADJDAYS has no ORDER BY, so index n - 1 is whatever the server returns as the
                ' nth row. Index 4 and index 59 are treated as days 5 and 60.
                For cnt = 1 To 60
                    LiveMaturityDays(cnt - 1) = datData.Tables(0).Rows(cnt - 1).Item("fldMSAAdjValue")
                Next cnt

                ' Load bases array. 
                sBases(0) = "GRL"
                ' These codes are not read again here; ConvertMuscleScoreToHashTable builds its
                ' own suffixes, two of which differ: "SC" and "CN" instead of "SCT" and "CRN".
                sBases(1) = "RST"
                sBases(2) = "SFR"
                sBases(3) = "TSL"
                sBases(4) = "SCT"
                sBases(5) = "CRN"
                sBases(6) = "SSB"
                sBases(7) = "YAK"


                ' Apply MSA Grader Algorithm
                eval = 0

                If blnMSAOverride Then
                    vUoss += 10
                    vUpH = 5.7
                    vUtemp = 7
                    vUmb = 100
                End If

                Dim sngMB As Single
                Dim strBoningGroup As String

                If blnMSARibFatOverride Then

                    ' Adjust if Code is < 5 then make 0 linear number.

                    If vRibFat < 5 Then
                        vRibFat = 0
                    Else

                        ' Adjust rib fat for sex
                        If UCase(vSex) = "M" Then

                            ' Calculate rib fat depth based on data - males
                            If (-1.7 + (0.4 * vRibFat) + (0.01 * vHSCW)) > 0 Then
                                vRibFat = -1.7 + (0.4 * vRibFat) + (0.01 * vHSCW)
                            Else
                                vRibFat = 0
                            End If

                        Else

                            ' Calculate rib fat depth based on data - females
                            If (-4.3 + (0.4 * vRibFat) + (0.03 * vHSCW)) > 0 Then
                                vRibFat = -4.3 + (0.4 * vRibFat) + (0.03 * vHSCW)
                            Else
                                vRibFat = 0
                            End If

                        End If

                    End If

                End If

                ' Check what percentage of the pure heritage of the carcass.
                vEpbi1 = 0
                ' "X" is a marker rather than a percentage. It is replaced by 110 only so the hump
                ' step below can tell which multiplier to use.
                If UCase(vEpbi) = "X" Then
                    vEpbi1 = 110
                Else
                    vEpbi1 = vEpbi
                End If

                ' Convert hump height from MM to CM and adjust for carcass weight.
                vHump1 = CDbl(vHump / 10) - (CStr(vHSCW) / 100) - 4.0
                ' vHump1 is hump height in cm minus HSCW/100 minus 4. For example, 100 mm at 300
                ' kg gives 10 - 3 - 4 = 3. An "X" carcass multiplies by 20 (giving 60), others by
                ' 10 (giving 30), and the result is clamped to 0 to 100 below.
                If (vEpbi1 = 110) Then
                    vEpbi1 = vHump1 * 20.0
                Else
                    vEpbi1 = vHump1 * 10.0
                End If

                ' Set and apply maximum limit
                If (vEpbi1 > 100) Then
                    vEpbi1 = 100
                End If

                ' Set and apply minimum limit
                If (vEpbi1 < 0) Then
                    vEpbi1 = 0
                End If

                ' Use the greater of the hump based and the recorded breed percentage.
                If UCase(vEpbi) <> "X" Then
                    ' For a recorded percentage, epbi is the larger of the recorded value and the
                    ' hump estimate. For example, recorded 25 with hump estimate 30 gives 30. For
                    ' "X", only the hump estimate counts.
                    If vEpbi1 < vEpbi Then
                        epbi = vEpbi
                    Else
                        epbi = vEpbi1
                    End If
                Else
                    epbi = vEpbi1
                End If

                ' Get hanging method.
                Select Case UCase(vHang)
                    ' Any hanging method other than these five leaves intHang at 0. The later
                    ' index intHang - 1 then throws, and the method logs and returns Nothing.
                    Case "AT"
                        intHang = 1
                    Case "TC"
                        intHang = 2
                    Case "TS"
                        intHang = 3
                    Case "TL"
                        intHang = 4
                    Case "TX"
                        intHang = 5
                End Select

                If UCase(vRinseFlush) = "Y" Then
                    ' Rinse/flush reduces the weight used for the ageing adjustment by 2.5%. For
                    ' example, 300 kg becomes 292.5 kg, so adjDays below is 12.5.
                    bleach = vHSCW * 0.975
                Else
                    bleach = vHSCW
                End If

                ' Get OSSC associated with the OSS.
                For intOssIndex = 1 To 51
                    ' Only an exact match sets ossc, and a later match overwrites an earlier one.
                    ' A value not in the table leaves ossc at 0.
                    If iUoss(0, intOssIndex - 1) = vUoss Then ossc = iUoss(1, intOssIndex - 1)
                Next

                ' Sex adjustment.
                If UCase(vSex) = "F" Then
                    ' For a female with ossc 2, this gives 0.3 - 0.007 * 4 = 0.272, added to iss.
                    sex = 0.3 - (0.007 * (ossc ^ 2.0))
                Else
                    sex = 0.0
                End If

                ' Adjust OSS
                adjDays = (bleach - 280)
                ' The ossification term is a cubic in ossc plus a weight slope. With ossc 0 and
                ' adjDays 0, iss is 3.2584; each kilogram away from 280 adds (-0.000702 + 0.000912
                ' * ossc).
                iss = 3.2584 - (0.8358 * ossc) + (0.06247 * (ossc ^ 2)) - (0.00228 * (ossc ^ 3)) + (((-0.000702) + (0.000912 * ossc)) * adjDays)

                iss += sex

                ' pH is corrected by 0.01 for each degree away from 7. For example, 5.6 at 9
                ' degrees gives 5.62.
                pH = vUpH + (0.01 * (vUtemp - 7))

                ' Get hormone growth promote.
                If (UCase(vHGP) = "N") Then
                    ' Without HGP, growthEffect is +0.01 and hgp 0, which zeroes the HGP ageing
                    ' slope. With HGP, growthEffect is -0.06 and hgp 1.
                    hgp = 0.0
                    growthEffect = 0.01
                Else
                    hgp = 1.0
                    growthEffect = -0.06
                End If

                ' Adjust for saleyard.
                If UCase(vSaleYard) = "Y" Then
                    ' eval starts at 0 just above, so this penalty and the fat and pH terms below
                    ' build one carcass-wide base shared by every muscle.
                    eval = eval - 5.0
                End If

                ' Adjust rib fat for rinse status.
                If UCase(vRinseFlush) = "Y" Then
                    ' Calculate fat adjustment.
                    pint = 10.79 - (13.37 / (((vRibFat - 1) + 0.5) ^ 0.1))
                Else
                    ' Calculate fat adjustment
                    pint = 10.79 - (13.37 / ((vRibFat + 0.5) ^ 0.1))
                End If

                ' Set overall evaluation to = overall evaluation + pint.
                eval = eval + pint

                ' Adjust overall eval for pH.
                evalPHU = -5.0 * (System.Math.Abs((pH - 5.5)) ^ 1.6)
                ' The pH penalty grows with distance from 5.5. For example, pH 5.62 gives -5 *
                ' 0.12^1.6, about -0.17. The rib fat term just above, with rib fat 6 and no rinse,
                ' is about 10.79 - 13.37 / 6.5^0.1, or -0.30.
                eval = eval + evalPHU

                ' Females with an ossification score of 500 or more lose a further 4 points on
                ' every muscle.
                If (vUoss >= 500) And (UCase(vSex) = "F") Then
                    eval = eval - 4.0
                End If

                ' Evaluate each muscle.
                For intMuscle = 1 To 40

                    ' Each muscle starts from the shared carcass score, then gets its own sex,
                    ' vealer, marbling, breed, hanging and ossification terms.
                    evalMuscle(intMuscle - 1) = eval

                    ' Sex adjustment
                    If UCase(vSex) = "F" Then
                        evalMuscle(intMuscle - 1) = evalMuscle(intMuscle - 1) + SexAdjustment(intMuscle - 1)
                    End If

                    ' Milk fed vealer
                    If UCase(vMFV) = "Y" Then
                        evalMuscle(intMuscle - 1) = evalMuscle(intMuscle - 1) + MuscleClass(intMuscle - 1)
                    End If

                    ' Marbling adjustment
                    sngMB = CSng(vUmb)
                    If sngMB > 500 Then
                        ' Marbling above 500 is compressed. For example, 600 becomes 500 + 525 *
                        ' 100 / 625 = 584.
                        sngMB = CSng(500 + ((525 * (vUmb - 500)) / (vUmb + 25)))
                    End If
                    ' The marbling term is zero at 260 and changes linearly with the muscle's
                    ' coefficient.
                    mbAdj = OSSEffect(intMuscle - 1) * (sngMB - 260)
                    evalMuscle(intMuscle - 1) = evalMuscle(intMuscle - 1) + mbAdj

                    ' Breed adjustment
                    breedAdj = -epbi * DressingPercentage(intMuscle - 1)
                    ' The breed term is subtracted, so a higher epbi lowers every muscle with a
                    ' positive coefficient.
                    evalMuscle(intMuscle - 1) = evalMuscle(intMuscle - 1) + breedAdj

                    ' Hanging method
                    evalMuscle(intMuscle - 1) = evalMuscle(intMuscle - 1) + mUnbleached(intHang - 1, intMuscle - 1)

                    ' OSS adjustment
                    ossAdj = iss * MaximumPurebredEffect(intMuscle - 1)
                    ' The ossification term is added through the muscle's own coefficient.
                    evalMuscle(intMuscle - 1) = evalMuscle(intMuscle - 1) + ossAdj

                    ' Hormone growth promotant
                    evalHGP = 1 + (growthEffect * ShoulderClass(intMuscle - 1) * (1 - (0.07 * hgp * mBleached(0, intMuscle - 1) * 0)))
                    ' The two HGP values differ only by the final factor 0 or 1, so their
                    ' difference, set below, is -growthEffect * ShoulderClass * 0.07 * hgp *
                    ' mBleached(0, muscle). For hgp 0 it is exactly 0.
                    evalHGPTwo = 1 + (growthEffect * ShoulderClass(intMuscle - 1) * (1 - (0.07 * hgp * mBleached(0, intMuscle - 1) * 1)))

                    ' Used as the ageing slope of the base coefficient in the score formulas
                    ' below.
                    evalCarcass(intMuscle - 1) = (evalHGPTwo - evalHGP)
                    evalHGPArray(intMuscle - 1) = evalHGP

                Next

                ' Score each muscle and cooking method.
                For intMuscle = 1 To 40
                    For listItem = 1 To 8
                        ' Only methods with a positive base coefficient get a score. The others
                        ' keep the value cleared by ClearMSACutScores.
                        If mxBases(listItem - 1, intMuscle - 1) > 0 Then

                            ' Score at day 5 = base * (evalHGP + evalCarcass * (age5 - 10)) +
                            ' evalMuscle + bleached * (age5 - 10), where age5 is
                            ' LiveMaturityDays(4). For example, base 50 and evalHGP 1.01 give
                            ' 50.5; with evalMuscle 20 and age5 equal to 10, the score is 70.5,
                            ' which is 4 stars.
                            Dim dblScoreDay5 As Double = mxBases(listItem - 1, intMuscle - 1) * (evalHGPArray(intMuscle - 1) + evalCarcass(intMuscle - 1) * (LiveMaturityDays(4) - 10)) _
                                                         + evalMuscle(intMuscle - 1) + mBleached(intHang - 1, intMuscle - 1) * (LiveMaturityDays(4) - 10)

                            ' Cut-offs are 76.49, 63.49 and 45.49 for 5, 4 and 3 stars; anything
                            ' else is 2. A 5-star day-5 score also sets day 60 to 5, so the cell
                            ' becomes 500.
                            If dblScoreDay5 > 76.49 Then
                                intStarsDay5 = 5
                                intStarsDay60 = 5
                            Else
                                If dblScoreDay5 > 63.49 Then
                                    intStarsDay5 = 4
                                ElseIf dblScoreDay5 > 45.49 Then
                                    intStarsDay5 = 3
                                ElseIf dblScoreDay5 < 45.4998 Then
                                    intStarsDay5 = 2
                                End If

                                ' The day-60 score uses LiveMaturityDays(59) with an offset of 5
                                ' rather than the 10 used for day 5. dblStarCutOff remembers the
                                ' threshold that the day search below tests against.
                                Dim dblScoreDay60 As Double = mxBases(listItem - 1, intMuscle - 1) * (evalHGPArray(intMuscle - 1) + evalCarcass(intMuscle - 1) * (LiveMaturityDays(59) - 5)) _
                                                              + evalMuscle(intMuscle - 1) + mBleached(intHang - 1, intMuscle - 1) * (LiveMaturityDays(59) - 5)

                                If dblScoreDay60 > 76.49 Then
                                    intStarsDay60 = 5
                                    dblStarCutOff = 76.49
                                ElseIf dblScoreDay60 > 63.49 Then
                                    intStarsDay60 = 4
                                    dblStarCutOff = 63.49
                                ElseIf dblScoreDay60 > 45.49 Then
                                    intStarsDay60 = 3
                                    dblStarCutOff = 45.49
                                ElseIf dblScoreDay60 < 45.4998 Then
                                    intStarsDay60 = 2
                                    ' A day-60 score of 2 stars skips to the next cooking method
                                    ' without writing, so the cell stays at its cleared value.
                                    Continue For
                                End If

                                ' Find the day at which the higher grade is reached.
                                If intStarsDay60 > intStarsDay5 Then
                                    ' Walks from day 60 down and stops at the first day whose
                                    ' score, compared as Single, falls below the cut-off. dblDay
                                    ' is then set to that day + 1, the earliest day in the run
                                    ' that still meets it. For example, a dip at day 19 gives
                                    ' dblDay 20. If no day dips, the loop ends with dblDay 0.
                                    For dblDay = 60 To 1 Step -1
                                        If CSng(mxBases(listItem - 1, intMuscle - 1) * (evalHGPArray(intMuscle - 1) + evalCarcass(intMuscle - 1) * (LiveMaturityDays(dblDay - 1) - 5)) _
                                                + evalMuscle(intMuscle - 1) + mBleached(intHang - 1, intMuscle - 1) * (LiveMaturityDays(dblDay - 1) - 5)) < CSng(dblStarCutOff) Then
                                            ' Changing the loop variable and then exiting keeps
                                            ' the adjusted day in dblDay for the score below.
                                            dblDay = dblDay + 1
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If

                            ' An unchanged star level stores 100 times the stars, which
                            ' ConvertStarValue keeps as 300, 400 or 500.
                            If intStarsDay60 = intStarsDay5 Then
                                MSACutScores(listItem - 1, intMuscle - 1) = ConvertStarValue(intStarsDay5 * 100)
                            Else
                                ' A rise from 2 to 3 stars uses a base of 100 instead of 300. For
                                ' example, dblDay 10 gives 100 - 10 - 1 = 89, which
                                ' ConvertStarValue keeps.
                                If intStarsDay60 = 3 Then intStarsDay60 = 1
                                ' A rise to 4 stars reached at day 20 gives 400 - 20 - 1 = 379. If
                                ' no day dipped below the cut-off, dblDay 0 gives 399, which
                                ' ConvertStarValue rounds up to 400.
                                MSACutScores(listItem - 1, intMuscle - 1) = ConvertStarValue(intStarsDay60 * 100 - dblDay - 1)
                            End If

                        End If
                    Next
                Next

                ' Pass variables to search routine.
                strBoningGroup = CalculateBoningGroup(MSACutScores, bleachMSA, ConvertNullToEmptyString(vHang), lngKillNumber)

                ' update kill table with Boning group.
                UpdateMSABoningGroup(lngKillNumber, strBoningGroup)

                ' Add muscle scores to hashtable.
                htMuscleScores = ConvertMuscleScoreToHashTable(MSACutScores, bleachMSA)

                ' Add boning group to hashtable.
                htMuscleScores.Add("BoningGroup", strBoningGroup)

                ' Returning from inside SyncLock releases the lock, so the shared hashtable is
                ' handed back after the next caller may already be allowed to rebuild it.
                Return htMuscleScores
            End SyncLock

        Catch ex As Exception
            ' Return Error
            LogException(ex, "MSAGradeBasedOnValues")
        End Try

    End Function
    ''' <summary>
    ''' Finds the lowest boning group, from 1 to the MSABoning maximum, in which all 40 muscles pass
    ''' CheckMuscleGrade, then passes it to VerifyMSABoningGroupFromBoningTemplate. If no group
    ''' passes, the For loop leaves nGroup at the maximum + 1, and that value is what gets verified.
    ''' </summary>
    Private Function CalculateBoningGroup(MSACutScores(,) As Single, sCutName() As String, sHung As String, lngKillNumber As Long) As Integer

        Dim nGroup As Integer ' Boning group being analysed

        Dim validated As Boolean

        Try

            ' Start search at boning group 1
            Dim intMaxBoningGroup As Integer = GetMSAMaxBoningGroup()


            ' Each group costs up to 40 database queries, one per muscle, so a carcass that passes
            ' only a high group queries many times.
            For nGroup = 1 To intMaxBoningGroup
                Dim intRecord As Integer

                ' The inner loop stops at the first failing muscle. A group is accepted only when
                ' muscle 40 is reached and passes.
                For intRecord = 1 To 40

                    ' Exit loop if carcase does not make it into tested boning group.
                    If CheckMuscleGrade(MSACutScores, sCutName, nGroup, intRecord, sHung) = True Then

                        ' If last record was reached 
                        If intRecord = 40 Then
                            ' This value is replaced by the template check below, so only nGroup
                            ' reaches the result.
                            CalculateBoningGroup = nGroup
                            validated = True
                            Exit For
                        End If
                    Else
                        ' Carcass has a muscle that is not suited to the boning group, therefore exit loop.
                        Exit For

                    End If

                Next

                ' Exit if boning group has been found.
                If validated Then
                    Exit For

                End If

            Next

            ' Validate Boning group with companies MSA template.
            CalculateBoningGroup = VerifyMSABoningGroupFromBoningTemplate(nGroup, lngKillNumber)

        Catch ex As Exception
            ' Return Error
            LogException(ex, "CalculateBoningGroup")
        End Try

        ' Return integer as boning group.

    End Function
    ''' <summary>
    ''' Checks the kill's meat colour, fat colour, pH, rib fat, OSS, weight, eye muscle area and
    ''' loin temperature against each MSABoning row with an ID at or above the given group, and
    ''' takes the first row whose ranges all hold. The result is never below the given group. It is
    ''' the fitting row's group when higher, or the MSABoning maximum when no row fits. On failure
    ''' it logs and returns 0.
    ''' </summary>
    Public Function VerifyMSABoningGroupFromBoningTemplate(intrBoningGroup As Integer, lngKillNumber As Long) As Integer

        Dim datKillData As DataSet
        Dim datBoningGroupData As DataSet
        Dim datRow As DataRow
        Dim blnFailedBoning As Boolean
        Dim intNewBoningGroup As Integer


        Try

            ' The function result starts at 0, so an exception before the final comparisons
            ' returns 0.
            intNewBoningGroup = 0
            VerifyMSABoningGroupFromBoningTemplate = 0

            ' Get the maximum boning group .

            intNewBoningGroup = GetMSAMaxBoningGroup()

            ' Get Animals kill data.
            datKillData = ReturnSQLDatabaseTableDataset("SELECT * FROM [KILL] WHERE fldKillNumber = " & lngKillNumber)
            ' No ORDER BY is given, so "first fitting row" follows the order the server returns
            ' rows in.
            datBoningGroupData = ReturnSQLDatabaseTableDataset("SELECT * FROM MSABoning WHERE fldMSABoningGroupID > = " & intrBoningGroup)

            ' Find the first boning group from the template that the carcass fits.

            If datKillData.Tables(0).Rows.Count > 0 Then
                ' The kill row and its first column must be present, or no range is tested and the
                ' maximum group from above is used.
                If Not IsDBNull(datKillData.Tables(0).Rows(0).Item(0)) Then

                    ' Check validity of boning groups.
                    For Each datRow In datBoningGroupData.Tables(0).Rows

                        ' Check carcass meat colour.
                        If Not (CInt(Left(datKillData.Tables(0).Rows(0).Item("fldMSAMeatColour"), 1)) >= datRow("fldMSABoningGroupMCMin") And
                            CInt(Left(datKillData.Tables(0).Rows(0).Item("fldMSAMeatColour"), 1)) <= datRow("fldMSABoningGroupMCMax")) Then _
                            blnFailedBoning = True

                        ' Check carcass fat colour.
                        If Not (datKillData.Tables(0).Rows(0).Item("fldMSAFatColour") >= datRow("fldMSABoningGroupFCMin") And
                            datKillData.Tables(0).Rows(0).Item("fldMSAFatColour") <= datRow("fldMSABoningGroupFCMax")) Then _
                            blnFailedBoning = True

                        ' Check pH of current carcass.
                        If Not (datKillData.Tables(0).Rows(0).Item("fldMSAPHU") >= datRow("fldMSABoningGroupPHMin") And datKillData.Tables(0).Rows(0).Item("fldMSAPHU") <= datRow("fldMSABoningGroupPHMax")) Then _
                            blnFailedBoning = True

                        ' Check carcass rib fat.
                        If Not (datKillData.Tables(0).Rows(0).Item("fldMSARibFat") >= datRow("fldMSABoningGroupRFTMin") And datKillData.Tables(0).Rows(0).Item("fldMSARibFat") <= datRow("fldMSABoningGroupRFTMax")) Then _
                            blnFailedBoning = True

                        ' Check carcass OSS.
                        If Not (datKillData.Tables(0).Rows(0).Item("fldMSAOSS") > datRow("fldMSABoningGroupOSSMin") And datKillData.Tables(0).Rows(0).Item("fldMSAOSS") <= datRow("fldMSABoningGroupOSSMax")) Then _
                            blnFailedBoning = True

                        ' Check carcass weight.
                        If Not (datKillData.Tables(0).Rows(0).Item("fldKillWeight") >= datRow("fldMSABoningGroupMinWeight") And datKillData.Tables(0).Rows(0).Item("fldKillWeight") <= datRow("fldMSABoningGroupMaxWeight")) Then _
                            blnFailedBoning = True

                        ' Check carcass eye muscle area.
                        If Not (datKillData.Tables(0).Rows(0).Item("fldMSAEMA") >= datRow("fldMSABoningGroupEMAMin") And datKillData.Tables(0).Rows(0).Item("fldMSAEMA") <= datRow("fldMSABoningGroupEMAMAx")) Then _
                            blnFailedBoning = True

                        ' Check carcass loin temperature.
                        If Not (datKillData.Tables(0).Rows(0).Item("fldMSALoinTemp") >= datRow("fldMSABoningGroupLoinTempMin") And datKillData.Tables(0).Rows(0).Item("fldMSALoinTemp") <= datRow("fldMSABoningGroupLoinTempMax")) Then _
                            blnFailedBoning = True

                        ' Check if the carcass failed MSA grading.
                        If blnFailedBoning = False Then

                            ' Return current boning group.
                            intNewBoningGroup = datRow("fldMSABoningGroupID")
                            ' Leaving at the first fit means a later, lower-numbered row in the
                            ' result set is never considered.
                            Exit For
                        Else
                            ' Reset boning group fail indicator.
                            blnFailedBoning = False

                        End If

                    Next

                End If

            End If

            ' Test if new grade is greater or equal to grade.

            If intNewBoningGroup > intrBoningGroup Then
                ' Return the new boning group.
                VerifyMSABoningGroupFromBoningTemplate = intNewBoningGroup
            ElseIf intNewBoningGroup = intrBoningGroup Then
                ' Both remaining branches keep the given group. For example, given group 3 and a
                ' first fitting row of 5 gives 5, while a maximum of 9 with no fitting row also
                ' gives 9.
                VerifyMSABoningGroupFromBoningTemplate = intrBoningGroup

            ElseIf intNewBoningGroup < intrBoningGroup Then
                ' Return the old boning group.
                VerifyMSABoningGroupFromBoningTemplate = intrBoningGroup
            End If

            Exit Function

        Catch ex As Exception
            ' Return Error
            LogException(ex, "VerifyMSABoningGroupFromBoningTemplate")
        End Try

    End Function
    ''' <summary>
    ''' Returns the highest fldMSABoningGroupID in MSABONING. On a failed query, or a null MAX from
    ''' an empty table, the conversion throws and the function returns 0.
    ''' </summary>
    Public Function GetMSAMaxBoningGroup() As Integer

        Try

            GetMSAMaxBoningGroup = 0

            ' The query result is read in one expression, so a Nothing DataSet from
            ' ReturnSQLDatabaseTableDataset also ends in the Catch.
            GetMSAMaxBoningGroup = ReturnSQLDatabaseTableDataset("SELECT MAX(fldMSABoningGroupID) AS MaxID FROM MSABONING").Tables(0).Rows(0).Item("MaxID")


        Catch ex As Exception
            ' Return Error
            LogException(ex, "GetMSAMaxBoningGroup")
        End Try

    End Function
    ''' <summary>
    ''' Looks up the minimum scores for one muscle, group and hanging method, and fails the muscle
    ''' if any non-null minimum exceeds its score for that cooking method. Columns 3 to 10, by
    ''' position, are matched to MSACutScores rows 0 to 7 (GRL to YAK), so the column order of
    ''' MSABONINGDATA matters. For example, a minimum of 400 in column 3 against a GRL score of 379
    ''' fails.
    ''' </summary>
    Private Function CheckMuscleGrade(MSACutScores(,) As Single, sCutName() As String, intBoningGroup As Integer, nCut As Integer, sHung As String) As Boolean

        ' Checks the specified muscle grade against the relative test cut-off for a given boning group.

        Dim datMSABoningData As DataSet

        Try

            ' Get boning range for cut.
            datMSABoningData = SqlHelper.ExecuteDataset(My.Settings.ConnectionString, CommandType.Text,
                                        "SELECT * FROM dbo.MSABONINGDATA WHERE ((fldMSABoningGroupID = " & intBoningGroup & ")" _
                                        & " AND (fldMSAMuscleCode = @MuscleCode)" _
                                        & " AND (fldMSAMuscleHangType = @HangType))",
                                        New SqlParameter("@MuscleCode", If(sCutName(nCut - 1), "")),
                                        New SqlParameter("@HangType", If(sHung, "")))

            ' Set before the tests, so each early Exit Function returns False.
            CheckMuscleGrade = False

            ' When no limits row exists for this muscle, group and hanging method, the muscle
            ' passes.
            If datMSABoningData.Tables(0).Rows.Count > 0 Then

                ' Check if cut passes muscle threshold test
                If Not IsDBNull(datMSABoningData.Tables(0).Rows(0).Item(3)) Then
                    ' A cleared cell holds 0, so any positive minimum fails a muscle that was not
                    ' scored for that method.
                    If datMSABoningData.Tables(0).Rows(0).Item(3) > MSACutScores(0, nCut - 1) Then Exit Function
                End If

                If Not IsDBNull(datMSABoningData.Tables(0).Rows(0).Item(4)) Then
                    If datMSABoningData.Tables(0).Rows(0).Item(4) > MSACutScores(1, nCut - 1) Then Exit Function
                End If

                If Not IsDBNull(datMSABoningData.Tables(0).Rows(0).Item(5)) Then
                    If datMSABoningData.Tables(0).Rows(0).Item(5) > MSACutScores(2, nCut - 1) Then Exit Function
                End If

                If Not IsDBNull(datMSABoningData.Tables(0).Rows(0).Item(6)) Then
                    If datMSABoningData.Tables(0).Rows(0).Item(6) > MSACutScores(3, nCut - 1) Then Exit Function
                End If

                If Not IsDBNull(datMSABoningData.Tables(0).Rows(0).Item(7)) Then
                    If datMSABoningData.Tables(0).Rows(0).Item(7) > MSACutScores(4, nCut - 1) Then Exit Function
                End If

                If Not IsDBNull(datMSABoningData.Tables(0).Rows(0).Item(8)) Then
                    If datMSABoningData.Tables(0).Rows(0).Item(8) > MSACutScores(5, nCut - 1) Then Exit Function
                End If

                If Not IsDBNull(datMSABoningData.Tables(0).Rows(0).Item(9)) Then
                    If datMSABoningData.Tables(0).Rows(0).Item(9) > MSACutScores(6, nCut - 1) Then Exit Function
                End If

                If Not IsDBNull(datMSABoningData.Tables(0).Rows(0).Item(10)) Then
                    If datMSABoningData.Tables(0).Rows(0).Item(10) > MSACutScores(7, nCut - 1) Then Exit Function

                End If

            Else
                ' No muscle grade limits exist for the boning group.
                CheckMuscleGrade = True

            End If

            ' Cut passes all tests
            CheckMuscleGrade = True

        Catch ex As Exception
            ' Return Error
            LogException(ex, "CheckMuscleGrade")

        Finally
            datMSABoningData.Dispose()
        End Try


    End Function


    ''' <summary>
    ''' Writes a numbered header from CreateGradingHeader and then each row as exactly 183 fields, 0
    ''' to 182. A table with fewer columns throws, and the method logs, closes the file and leaves
    ''' it partly written. Fields 40 to 182, except 177, are padded to three digits. All rows are
    ''' built in memory and written in one call at the end.
    ''' </summary>
    Public Sub WriteCSV(myDataSet As DataSet, strFileName As String)
        ' This Sub Writes the DataSet CSV file 

        Dim objFile As TextWriter = Nothing
        Try

            ' Create output file.
            If File.Exists(strFileName) Then Kill(strFileName)

            ' CreateText creates the file new or truncates it, after the explicit delete above.
            objFile = File.CreateText(strFileName)

            Dim counter As Integer = 0
            Dim rowCounter As Integer = 0
            Dim currentRow As String
            ' Write column headings
            objFile.WriteLine(CreateGradingHeader)

            ' Write Data to output file.
            Do While rowCounter < myDataSet.Tables(0).Rows.Count
                ' currentRow is not reset between rows; it collects every row so the single Write
                ' at the end outputs all of them.
                counter = 0
                ' Loop through columns in row writing appropriate value (alpha or numeric) to the output file

                Do While counter <= 182
                    ' Write score columns as 3 digit character strings.
                    If counter >= 40 And counter <= 182 And counter <> 177 Then
                        ' For example, 89 is written as "089" and a null score as "000"; values
                        ' longer than three characters are written unchanged.
                        currentRow = currentRow + AddleadingZeros(myDataSet.Tables(0).Rows(rowCounter).Item(counter), 3) + ","
                    Else
                        ' Write string as is.
                        currentRow = currentRow & myDataSet.Tables(0).Rows(rowCounter).Item(counter) & ","

                    End If

                    ' Increment the counters 
                    counter = counter + 1

                Loop

                ' Remove extra comma from end of string
                currentRow = Mid(currentRow, 1, Len(currentRow) - 1)
                'Add line end to the string
                currentRow = currentRow + vbNewLine
                ' Each row ends with the platform newline, so the file ends with a line break
                ' after the last row.
                rowCounter = rowCounter + 1

            Loop

            ' An empty table leaves currentRow as Nothing, which writes nothing, so the file then
            ' holds only the header line.
            objFile.Write(currentRow)
            objFile.Close


        Catch ex As Exception
            LogException(ex, "WriteCSV")
            If objFile IsNot Nothing Then objFile.Close()


        End Try


    End Sub

    ''' <summary>
    ''' Joins every column of every row with commas and newlines, with no header, no padding and no
    ''' quoting. An empty table returns Nothing, and a failure returns Nothing after logging.
    ''' </summary>
    Public Function ConvertTableToCSVString(myDataSet As DataSet) As String
        ' This script converts the data table to a string.

        Try

            Dim counter As Integer = 0
            Dim rowCounter As Integer = 0
            Dim currentRow As String

            ' Write Data to output string.
            Do While rowCounter < myDataSet.Tables(0).Rows.Count
                counter = 0
                ' Loop through columns in row writing each value to the output string

                Do While counter < myDataSet.Tables(0).Columns.Count
                    ' Write string to row.
                    currentRow = currentRow & myDataSet.Tables(0).Rows(rowCounter).Item(counter) & ","
                    ' Increment the counters 
                    counter = counter + 1

                Loop

                ' Remove extra comma from end of string
                currentRow = Mid(currentRow, 1, Len(currentRow) - 1)
                'Add line end to the string
                currentRow = currentRow + vbNewLine
                rowCounter = rowCounter + 1

            Loop

            ' The result ends with a newline after the last row.
            ConvertTableToCSVString = currentRow


        Catch ex As Exception
            LogException(ex, "ConvertTableToCSVString")


        End Try


    End Function
    ''' <summary>
    ''' Returns "0,1,2,...,182", one number for each column WriteCSV writes.
    ''' </summary>
    Private Function CreateGradingHeader() As String

        ' PURPOSE    :  Creates the numbered column header line of the grading file.

        Dim strColumn As String
        Dim strHeader As String

        Try

            'Create column header
            strColumn = 0
            ' The counter is a String, but VB converts it to a number for the comparison and the
            ' addition, so the loop still counts 0 to 182.
            Do While strColumn <= 182
                ' Write individual row pieces.
                strHeader = strHeader + strColumn.ToString + ","
                ' Increment counters
                strColumn = strColumn + 1
            Loop

            ' Remove extra comma from end of string
            strHeader = Mid(strHeader, 1, Len(strHeader) - 1)
            ' The trailing comma was trimmed above, so the header has 183 fields to match each
            ' data row.
            CreateGradingHeader = strHeader

        Catch ex As Exception
            LogException(ex, "CreateGradingHeader")


        End Try
    End Function
    ''' <summary>
    ''' Builds a key for each of the 40 muscles and 8 cooking methods: the muscle code followed by
    ''' GRL, RST, SFR, TSL, SC, CN, SSB or YAK. Each value is the score as a string. Two muscles
    ''' with the same code make Add throw, and the function logs and returns Nothing.
    ''' </summary>
    Private Function ConvertMuscleScoreToHashTable(MSACutScores(,) As Single, sCutName() As String) As Hashtable

        ' PURPOSE    :  Converts the muscle scores into a hashtable keyed on muscle and cooking method.

        Dim muscleCode As Integer
        Dim scoreCode As Integer

        Dim strMuscle As String
        Dim strMuscleCode As String
        Dim strScore As String

        Dim htCarcassScore As New Hashtable

        Try
            ' ExecuteMSATestFile looks up results by test-file column name, so those names must
            ' match these keys exactly.
            For muscleCode = 1 To 40
                For scoreCode = 1 To 8

                    ' Set MSA muscle code.
                    Select Case scoreCode
                        Case 1
                            strMuscle = "GRL"
                        Case 2
                            strMuscle = "RST"
                        Case 3
                            strMuscle = "SFR"
                        Case 4
                            strMuscle = "TSL"
                        Case 5
                            strMuscle = "SC"
                        Case 6
                            strMuscle = "CN"
                        Case 7
                            strMuscle = "SSB"
                        Case 8
                            strMuscle = "YAK"
                    End Select


                    ' Insert data into hash table.
                    strMuscleCode = sCutName(muscleCode - 1) & strMuscle
                    ' Each score is stored as a string, for example 379 as "379" and an unscored
                    ' cell as "0".
                    strScore = IIf(IsDBNull(MSACutScores(scoreCode - 1, muscleCode - 1)),
                                   "", MSACutScores(scoreCode - 1, muscleCode - 1))
                    ' Add rejects a duplicate key, so each combination of muscle code and suffix
                    ' must be unique.
                    htCarcassScore.Add(strMuscleCode, strScore)
                Next
            Next

            ' Return hashtable of data.
            ConvertMuscleScoreToHashTable = htCarcassScore

        Catch ex As Exception
            LogException(ex, "ConvertMuscleScoreToHashTable")


        End Try

    End Function
    ''' <summary>
    ''' Resets the 8 by 40 score cells that scoring uses to 0, so cooking methods that are not
    ''' scored in this run do not keep values from a previous carcass.
    ''' </summary>
    Private Sub ClearMSACutScores()
        ' Sets the values of the variables MSACutScores() to being empty.
        Dim scoreCode As Integer
        Dim muscleCode As Integer
        Try
            For muscleCode = 1 To 40
                For scoreCode = 1 To 8

                    ' Nothing assigned to a Single stores 0.
                    MSACutScores(scoreCode - 1, muscleCode - 1) = Nothing


                Next
            Next

        Catch ex As Exception
            LogException(ex, "ClearMSACutScores")

        End Try

    End Sub
    ''' <summary>
    ''' Grades every row of MSAMasterTestFile with a nonzero EQSREF through MSAGradeBasedOnValues,
    ''' echoes each row's inputs to the console, copies the boning group and the muscle scores into
    ''' the row, and writes all rows with WriteCSV to a results file in the grading folder. Kill
    ''' number 0 is passed, so the boning group update targets kill 0.
    ''' </summary>
    Public Sub ExecuteMSATestFile()
        ' Execute the grading algorithm, obtains values and writes to grader input file.

        Dim datMSATestFile As DataSet
        ' Count on number of test cases to analys
        Dim intCount As Integer
        ' Variable to itterate with intcount
        Dim currentTestNumber As Integer
        Dim dsTbl As DataTable
        Dim htTestCaseCarcassTest As Hashtable
        Try


            ' Get Test Cases
            htTestCaseCarcassTest = New Hashtable

            ' The test table must have at least 183 columns for WriteCSV, with result columns at
            ' positions 40 to 174 named like the score hashtable keys.
            datMSATestFile = ReturnSQLDatabaseTableDataset("SELECT * FROM MSAMasterTestFile WHERE (EQSREF <> 0)")

            intCount = datMSATestFile.Tables(0).Rows.Count
            currentTestNumber = 0
            dsTbl = datMSATestFile.Tables(0)

            Do While currentTestNumber < intCount

                ' The input columns are echoed before grading, so a failing case can be matched to
                ' its inputs in the console output.
                Console.Write("TBC: " & datMSATestFile.Tables(0).Rows(currentTestNumber).Item("TBC") & vbNewLine)
                Console.Write("Sex: " & datMSATestFile.Tables(0).Rows(currentTestNumber).Item("Sex") & vbNewLine)
                Console.Write("HGP: " & datMSATestFile.Tables(0).Rows(currentTestNumber).Item("HGP") & vbNewLine)
                Console.Write("MFV: " & datMSATestFile.Tables(0).Rows(currentTestNumber).Item("MFV") & vbNewLine)
                Console.Write("SaleYard: " & datMSATestFile.Tables(0).Rows(currentTestNumber).Item("SaleYard") & vbNewLine)
                Console.Write("Rinse: " & datMSATestFile.Tables(0).Rows(currentTestNumber).Item("Rinse") & vbNewLine)
                Console.Write("HSCW: " & datMSATestFile.Tables(0).Rows(currentTestNumber).Item("HSCW") & vbNewLine)
                Console.Write("Hang: " & datMSATestFile.Tables(0).Rows(currentTestNumber).Item("Hang") & vbNewLine)
                Console.Write("HumpCold: " & datMSATestFile.Tables(0).Rows(currentTestNumber).Item("HumpCold") & vbNewLine)
                Console.Write("OSSCold: " & datMSATestFile.Tables(0).Rows(currentTestNumber).Item("OSSCold") & vbNewLine)
                Console.Write("MSAMB: " & datMSATestFile.Tables(0).Rows(currentTestNumber).Item("MSAMB") & vbNewLine)
                Console.Write("P8: " & datMSATestFile.Tables(0).Rows(currentTestNumber).Item("P8") & vbNewLine)
                Console.Write("PH: " & datMSATestFile.Tables(0).Rows(currentTestNumber).Item("PH") & vbNewLine)
                Console.Write("LoinTEMP: " & datMSATestFile.Tables(0).Rows(currentTestNumber).Item("LoinTEMP") & vbNewLine)
                Console.Write("DaysAge: " & datMSATestFile.Tables(0).Rows(currentTestNumber).Item("DaysAge") & vbNewLine)

                ' The test file supplies P8 as the rib fat input and rounds loin temperature to
                ' one decimal, as MSAGrade does.
                htTestCaseCarcassTest = MSAGradeBasedOnValues(datMSATestFile.Tables(0).Rows(currentTestNumber).Item("TBC"),
                                                    datMSATestFile.Tables(0).Rows(currentTestNumber).Item("Sex"),
                                                    datMSATestFile.Tables(0).Rows(currentTestNumber).Item("HGP"),
                                                    datMSATestFile.Tables(0).Rows(currentTestNumber).Item("MFV"),
                                                    datMSATestFile.Tables(0).Rows(currentTestNumber).Item("SaleYard"),
                                                    datMSATestFile.Tables(0).Rows(currentTestNumber).Item("Rinse"),
                                                    datMSATestFile.Tables(0).Rows(currentTestNumber).Item("HSCW"),
                                                    datMSATestFile.Tables(0).Rows(currentTestNumber).Item("Hang"),
                                                    datMSATestFile.Tables(0).Rows(currentTestNumber).Item("HumpCold"),
                                                    datMSATestFile.Tables(0).Rows(currentTestNumber).Item("OSSCold"),
                                                    datMSATestFile.Tables(0).Rows(currentTestNumber).Item("MSAMB"),
                                                    datMSATestFile.Tables(0).Rows(currentTestNumber).Item("P8"),
                                                    datMSATestFile.Tables(0).Rows(currentTestNumber).Item("PH"),
                                                    CDec(Format(datMSATestFile.Tables(0).Rows(currentTestNumber).Item("LoinTEMP"), "0.0")),
                                                    datMSATestFile.Tables(0).Rows(currentTestNumber).Item("DaysAge"),
                                                    0)

                ' A failed grading returns Nothing, so reading "BoningGroup" throws and ends the
                ' whole run, and no results file is written.
                datMSATestFile.Tables(0).Rows(currentTestNumber).Item("BoningGroup") = htTestCaseCarcassTest("BoningGroup")

                ' Save the results to the CSV File.
                Dim itemCount As Integer
                Dim columnName As String
                Dim columnValue As String

                ' Only columns 40 to 174 are filled from the scores; WriteCSV pads 40 to 182
                ' (except 177) as it writes.
                For itemCount = 40 To 174
                    ' Get the column name.
                    columnName = dsTbl.Columns(itemCount).ColumnName

                    ' A column whose name is not a score key gets Nothing from the hashtable,
                    ' which AddleadingZeros turns into "000", the same as this default.
                    columnValue = "000"
                    ' For example, a score of "89" is stored as "089".
                    If IsDBNull(htTestCaseCarcassTest(dsTbl.Columns(itemCount).ColumnName)) = False Then
                        ' Code below converts numbers to three characters.
                        columnValue = AddleadingZeros(htTestCaseCarcassTest(columnName), 3)
                        datMSATestFile.Tables(0).Rows(currentTestNumber).Item(itemCount) = columnValue

                    Else
                        datMSATestFile.Tables(0).Rows(currentTestNumber).Item(itemCount) = columnValue

                    End If

                Next

                ' Increment test case counter.
                currentTestNumber = currentTestNumber + 1
            Loop

            ' The results file is deleted and rewritten on each run.
            WriteCSV(datMSATestFile, strConstMSAGradingPath & "\MasterTestFile-Valtatia-Results.csv")

            Exit Sub

        Catch ex As Exception
            ' Return Error
            LogException(ex, "ExecuteMSATestFile")


        End Try
    End Sub
    ''' <summary>
    ''' Stores the boning group text as a parameter on the kill row. Nothing becomes an empty
    ''' string, and failures are only logged.
    ''' </summary>
    Public Sub UpdateMSABoningGroup(lngKillNumber As Long, strBoningGroup As String)

        Dim strSQL As String
        Dim strConnection As String

        Try

            strConnection = My.Settings.ConnectionString


            ' Create SQL String.
            strSQL = "UPDATE [KILL] SET fldMSABoningGroup = @BoningGroup" _
                                    & " WHERE ([KILL].fldKillNumber = " & lngKillNumber & ")"

            ' Run update query against the KILL table.
            SqlHelper.ExecuteNonQuery(strConnection, CommandType.Text, strSQL,
                                      New SqlParameter("@BoningGroup", If(strBoningGroup, "")))


            Exit Sub

        Catch ex As Exception
            ' Return Error
            LogException(ex, "UpdateMSABoningGroup")
        End Try

    End Sub
    ''' <summary>
    ''' Turns a table into a "results" element with one "row" child per row. Each column becomes an
    ''' attribute of the row, so a row with columns A=1 and B null gives row A="1" B="".
    ''' </summary>
    Private Function DataTableToXmlElement(objTable As DataTable) As XmlElement
        ' Generates an XmlElement from the specified data table.

        ' Create new XmlDocument in order to create a new XmlElement
        ' based on the specified DataTable.
        Dim objXmlDocument = New XmlDocument()
        ' The element is created by a document that is not returned, so callers must import it
        ' before adding it to another document.
        Dim objDataTableElement As XmlElement = objXmlDocument.CreateElement("results")

        ' Iterate though all the rows in the table and generate a new
        ' XmlElement for each row.  Then turn the columns
        ' into XmlElement attributes.
        For Each objRow As DataRow In objTable.Rows

            ' Create the element [DO NOT USE objTable.TableName, it will
            ' cause invalid element name characters like / or whitespace]
            Dim objRowElement As XmlElement = objXmlDocument.CreateElement("row")

            ' Turn all columns into attributes of the row element.
            For Each objColumn As DataColumn In objTable.Columns
                ' Null columns still get an attribute with an empty value, so every row element
                ' carries every column name.
                If Not objRow.IsNull(objColumn.ColumnName) Then
                    ' Create the attribute and set the value
                    objRowElement.SetAttribute(objColumn.ColumnName, objRow(objColumn.ColumnName))
                Else
                    objRowElement.SetAttribute(objColumn.ColumnName, "")

                End If
            Next

            ' Append the element to the document elements
            objDataTableElement.AppendChild(objRowElement)
        Next

        ' Return the XMLElement with all the table data transformed
        ' into elements and attributes.
        Return objDataTableElement
    End Function
    ''' <summary>
    ''' Returns an empty string for a database null and CStr of the value otherwise, as Object.
    ''' Nothing converts to an empty string too, and a value CStr cannot convert is logged and
    ''' returns Nothing.
    ''' </summary>
    Public Function ConvertNullToEmptyString(objData As Object) As Object

        ' PURPOSE    :  Returns an empty string for a database null, otherwise the value as a string.

        Try

            ' Set check that value is null.
            If IsDBNull(objData) Then
                ConvertNullToEmptyString = ""
                Exit Function
            End If

            ' For example, the integer 3 becomes "3".
            ConvertNullToEmptyString = CStr(objData)

        Catch ex As Exception
            ' Return Error
            LogException(ex, "ConvertNullToEmptyString")

        End Try


    End Function
    ''' <summary>
    ''' Maps a raw star value to the stored score. Values 64 to 94, 364 to 394 and 464 to 494 pass
    ''' through unchanged. Values just under or just over a hundred step snap to 300, 400 or 500.
    ''' Anything else becomes 0. For example, 89 stays 89, 97 gives 300, 310 gives 300, 379 stays
    ''' 379 and 399 gives 400.
    ''' </summary>
    Private Function ConvertStarValue(intStarValue As Integer) As Integer

        Try

            ' A day-60 score of 3 stars with a base of 100 reached late, such as 100 - 40 - 1 =
            ' 59, falls here and is stored as 0.
            If intStarValue < 64 Then
                ConvertStarValue = 0
            ElseIf intStarValue >= 64 And intStarValue <= 94 Then
                ConvertStarValue = intStarValue
            ElseIf intStarValue > 94 And intStarValue <= 99 Then
                ConvertStarValue = 300
            ElseIf intStarValue = 300 Then
                ConvertStarValue = 300
            ElseIf intStarValue > 300 And intStarValue < 364 Then
                ConvertStarValue = 300
            ElseIf intStarValue >= 364 And intStarValue <= 394 Then
                ConvertStarValue = intStarValue
            ElseIf intStarValue > 394 And intStarValue <= 399 Then
                ConvertStarValue = 400
            ElseIf intStarValue = 400 Then
                ConvertStarValue = 400
            ElseIf intStarValue > 400 And intStarValue < 464 Then
                ConvertStarValue = 400
            ElseIf intStarValue >= 464 And intStarValue <= 494 Then
                ConvertStarValue = intStarValue
            ElseIf intStarValue > 494 And intStarValue <= 499 Then
                ConvertStarValue = 500
            ElseIf intStarValue = 500 Then
                ConvertStarValue = 500
            Else
                ConvertStarValue = 0
            End If

        Catch ex As Exception
            ' Return Error
            LogException(ex, "ConvertStarValue")

        End Try

    End Function
    ''' <summary>
    ''' Writes the given text into fldMSABoningGroup, the same column UpdateMSABoningGroup writes,
    ''' as a parameter.
    ''' </summary>
    Public Sub UpdateKillMSAGrade(lngKillNumber As Long, strGrade As String)

        Dim strSQL As String
        Dim strConnection As String

        Try

            ' An empty grade leaves the stored group unchanged. A Nothing grade also compares
            ' equal to "" in VB and exits here.
            If strGrade = "" Then Exit Sub

            strConnection = My.Settings.ConnectionString


            ' Create SQL String.
            strSQL = "UPDATE dbo.[KILL] SET fldMSABoningGroup = @Grade" _
                                    & " WHERE (dbo.[KILL].fldKillNumber = " & lngKillNumber & ")"

            ' Run update query against the KILL table.
            SqlHelper.ExecuteNonQuery(strConnection, CommandType.Text, strSQL,
                                      New SqlParameter("@Grade", strGrade))


            Exit Sub

        Catch ex As Exception
            ' Return Error
            LogException(ex, "UpdateKillMSAGrade")

        End Try
    End Sub

End Module
