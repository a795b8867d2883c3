' Grades one kill for MSA. Grade reads the kill and its lot and passes them to MSAFilterGrading,
' which picks candidate grade methods from the filter table. MSACutCookGrading then scores every
' cut/cook under each method and stores the results, and CheckIfBodyIsGradeable decides whether
' the chosen boning group is written back to the kill. Star ratings come from MSAGradingPerRecord,
' a fixed-coefficient formula evaluated at 0 days, at a maximum ageing day and, when those differ,
' at each day between. The class holds no fields: state travels only through parameters, the
' SqlConnection passed along and the database tables.
Imports System.Data.SqlClient
Imports PCS
Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' Every member is Shared, so callers never create an instance; each method either receives an open
''' SqlConnection or opens its own from My.Settings.ConnectionString.
''' </summary>
Public Class clsMSA

#Region "Grading Algorithm"

    ''' <summary>
    ''' Returns True when MSABoningData has at least one row for the given muscle code and boning
    ''' group whose first column is not null; the reader is read to the end rather than stopping at
    ''' the first match.
    ''' </summary>
    Private Shared Function CheckCutCook(ByVal SqlConnection As SqlConnection, ByVal intLevel As Integer, ByVal strCutType As String) As Boolean

        Dim bIsExist As Boolean = False
        ' SqlClient binds @Cut and @index by name, so the order in which the two parameters are
        ' added below does not matter.
        Dim strSQL As String = "SELECT fldMSABoningGroupID, fldMSAMuscleCode FROM MSABoningData WHERE (fldMSAMuscleCode = @Cut) And (fldMSABoningGroupID = @index)"
        Using SqlCommand As New SqlClient.SqlCommand(strSQL, SqlConnection)
            With SqlCommand
                .Parameters.AddWithValue("@index", intLevel)
                .Parameters.AddWithValue("@Cut", strCutType)
                Dim SqlDataReader As SqlClient.SqlDataReader = SqlCommand.ExecuteReader
                While SqlDataReader.Read()
                    If SqlDataReader.Item(0) IsNot DBNull.Value Then
                        bIsExist = True
                    End If
                End While
                SqlDataReader.Close()
            End With
        End Using
        Return bIsExist

    End Function

    ''' <summary>
    ''' Returns the highest boning group ID in MSABONING, or 99 when the table has no rows or the
    ''' maximum is null. MAX yields a single row, so the loop body runs at most once.
    ''' </summary>
    Private Shared Function GetMaxGroupID(ByVal SQLConnection As SqlConnection) As Integer
        Dim iGroupID As Integer = 99
        Dim strQuery As String = "SELECT MAX(fldMSABoningGroupID) AS MaxID FROM MSABONING"
        Using SQLCommand As New SqlCommand(strQuery, SQLConnection)
            Using objReader As SqlDataReader = SQLCommand.ExecuteReader()
                While objReader.Read()
                    If objReader.Item(0) IsNot DBNull.Value Then
                        ' The value read from the reader is converted implicitly to Integer.
                        iGroupID = objReader.Item(0)
                    End If
                End While
                objReader.Close()
            End Using
        End Using
        Return iGroupID
    End Function

    ''' <summary>
    ''' Picks the first boning group, at or above intBoningGroup, whose ranges contain every
    ''' measurement of the kill, and returns the larger of that group and intBoningGroup. The
    ''' connection is opened here and closed in Finally.
    ''' </summary>
    Private Shared Function VerifyBoningGroupFromBoningTemplate(ByVal intBoningGroup As Integer, ByVal lngKillNumber As Long) As Integer

        ' returns
        Dim intReturnBoningGroup As Integer

        Dim dsTransactions As DataSet
        Dim strSQL As String
        Dim blnOutOfRange As Boolean
        Dim ds As DataSet
        Dim row As DataRow
        Dim intAppliedBoningGroup As Integer = 0
        Dim ConnectionString As String = My.Settings.ConnectionString

        Dim SqlConnection As SqlConnection = New SqlConnection(ConnectionString)
        Try
            SqlConnection.Open()

            ' The highest group ID is the fallback. If no group matches, the result is max(highest
            ' ID, intBoningGroup); for example, with a highest ID of 12 and an input of 3, the
            ' result is 12.
            intReturnBoningGroup = GetMaxGroupID(SqlConnection)
            intAppliedBoningGroup = intReturnBoningGroup

            ' Only the first row of this data set is compared below.
            dsTransactions = clsPcsKill.GetDataSet(SqlConnection, lngKillNumber)

            ' The group number is concatenated into the SQL as an integer. The query has no ORDER
            ' BY, so which matching group counts as first depends on the row order the server
            ' returns.
            strSQL = "SELECT * " & _
                     "FROM MSABoning WHERE fldMSABoningGroupID > = " & intBoningGroup

            Using SqlCommand As New SqlCommand(strSQL, SqlConnection)
                Dim SqlDataAdapter As New SqlDataAdapter(SqlCommand)
                ds = New DataSet()
                SqlDataAdapter.Fill(ds, "MSABoning")
            End Using

            ' With no kill row, or a null first column, the loop is skipped and
            ' intAppliedBoningGroup keeps the highest group ID.
            If dsTransactions.Tables(0).Rows.Count > 0 Then
                ' Loop through the boning groups
                If Not IsDBNull(dsTransactions.Tables(0).Rows(0).Item(0)) Then

                    For Each row In ds.Tables(0).Rows
                        ' Only a group with every range met is taken. Meat colour is compared by its
                        ' first character as a number, e.g. "2B" → 2.
                        If Not (CInt(Left(dsTransactions.Tables(0).Rows(0).Item("fldMSAMeatColour"), 1)) >= row("fldMSABoningGroupMCMin") And CInt(Left(dsTransactions.Tables(0).Rows(0).Item("fldMSAMeatColour"), 1)) <= row("fldMSABoningGroupMCMax")) Then
                            blnOutOfRange = True
                        End If
                        If Not (dsTransactions.Tables(0).Rows(0).Item("fldMSAFatColour") >= row("fldMSABoningGroupFCMin") And dsTransactions.Tables(0).Rows(0).Item("fldMSAFatColour") <= row("fldMSABoningGroupFCMax")) Then
                            blnOutOfRange = True
                        End If
                        If Not (dsTransactions.Tables(0).Rows(0).Item("fldMSAPHU") >= row("fldMSABoningGroupPHMin") And dsTransactions.Tables(0).Rows(0).Item("fldMSAPHU") <= row("fldMSABoningGroupPHMax")) Then
                            blnOutOfRange = True
                        End If
                        If Not (dsTransactions.Tables(0).Rows(0).Item("fldMSARibFat") >= row("fldMSABoningGroupRFTMin") And dsTransactions.Tables(0).Rows(0).Item("fldMSARibFat") <= row("fldMSABoningGroupRFTMax")) Then
                            blnOutOfRange = True
                        End If
                        ' Unlike the other checks, the ossification lower bound is exclusive. With
                        ' a minimum of 100, an OSS of exactly 100 is out of range.
                        If Not (dsTransactions.Tables(0).Rows(0).Item("fldMSAOSS") > row("fldMSABoningGroupOSSMin") And dsTransactions.Tables(0).Rows(0).Item("fldMSAOSS") <= row("fldMSABoningGroupOSSMax")) Then
                            blnOutOfRange = True
                        End If
                        If Not (dsTransactions.Tables(0).Rows(0).Item("fldKillWeight") >= row("fldMSABoningGroupMinWeight") And dsTransactions.Tables(0).Rows(0).Item("fldKillWeight") <= row("fldMSABoningGroupMaxWeight")) Then
                            blnOutOfRange = True
                        End If
                        If Not (dsTransactions.Tables(0).Rows(0).Item("fldMSAEMA") >= row("fldMSABoningGroupEMAMin") And dsTransactions.Tables(0).Rows(0).Item("fldMSAEMA") <= row("fldMSABoningGroupEMAMAx")) Then
                            blnOutOfRange = True
                        End If
                        If Not (dsTransactions.Tables(0).Rows(0).Item("fldMSALoinTemp") >= row("fldMSABoningGroupLoinTempMin") And dsTransactions.Tables(0).Rows(0).Item("fldMSALoinTemp") <= row("fldMSABoningGroupLoinTempMax")) Then
                            blnOutOfRange = True
                        End If
                        If blnOutOfRange = False Then
                            ' The first group with no failed range wins, and Exit For stops the
                            ' search.
                            intAppliedBoningGroup = row("fldMSABoningGroupID")
                            Exit For
                        Else
                            ' Resets blnOutOfRange so the next group is judged on its own ranges.
                            blnOutOfRange = False
                        End If
                    Next

                End If ' .Tables(0).Rows(0).Item(0)

            End If 'Tables(0).Rows.count > 0

            ' Equivalent to taking the larger of intAppliedBoningGroup and intBoningGroup.
            If intAppliedBoningGroup > intBoningGroup Then
                intReturnBoningGroup = intAppliedBoningGroup
            ElseIf intAppliedBoningGroup = intBoningGroup Then
                intReturnBoningGroup = intBoningGroup
            ElseIf intAppliedBoningGroup < intBoningGroup Then
                intReturnBoningGroup = intBoningGroup
            End If

        Catch ex As Exception

        Finally
            ' Runs after an exception as well. The caught exception is dropped, and the method
            ' returns whatever intReturnBoningGroup held at that point.
            SqlConnection.Close()
            SqlConnection.Dispose()
        End Try

        ' Returns 0 if the failure happened before GetMaxGroupID returned, because
        ' intReturnBoningGroup was never assigned.
        Return intReturnBoningGroup
    End Function

    ''' <summary>
    ''' Grades one kill: it works out the filter groups and cut/cook stars, then stores the boning
    ''' group only if the body is gradeable. It returns "0" when the kill is not found or on an
    ''' error, which is logged.
    ''' </summary>
    Public Shared Function Grade(ByVal dsCutCook As DataSet, ByVal lngKillNumber As Long) As String
        ' These defaults are overwritten for each kill row read below. g_strWagyu is never
        ' reassigned, so grading here always receives "N" for it.
        Dim g_strHang As String = "AT"
        Dim g_strHGP As String = "Y"
        Dim g_strSex As String = "M"
        Dim g_decCarcaseWeight As Decimal = 294
        Dim g_decHumpHeight As Decimal = 70
        Dim g_decOSS As Decimal = 170
        Dim g_decMB As Decimal = 340
        Dim g_RibFat As Decimal = 8
        Dim g_decPH As Decimal = 5.6
        Dim g_decLoinTemp As Decimal = 7
        Dim g_strMFV As String = "N"
        Dim g_strRinseFlush As String = "N"
        Dim g_strSaleyard As String = "N"
        Dim g_strBreedby As String = "X"
        Dim g_strWagyu As String = "N"

        Dim KillDate As Date = Now
        Dim strGroupIndicator As String
        Dim strSQL As String
        Dim strMeatColour As String
        Dim strFatColour As String
        Dim strMSARuleGroup As String
        Dim boningGroup As Integer
        Dim ConnectionString As String = My.Settings.ConnectionString

        Try
            Using SqlConnection As SqlConnection = New SqlConnection(ConnectionString)
                SqlConnection.Open()
                ' Runs first for this kill number, before new MSACalc rows for the kill are
                ' bulk-copied in MSACutCookGrading.
                clsPCSMSACalc.Delete(SqlConnection, New SqlParameter("@fldKillNumber", lngKillNumber))

                ' Because of the inner join, a kill whose lot ID has no LOT row returns no rows.
                ' The loop is then skipped and boningGroup stays 0.
                strSQL = "SELECT [KILL].fldKillDate, " &
                            "[KILL].fldKillNumber, " &
                            "LOT.fldMSABreedPerc, " &
                            "[KILL].fldKillSex, " &
                            "LOT.fldMSAHGPStatus, " &
                            "LOT.fldMSAMilkFedVealer, " &
                            "LOT.fldMSASaleyard, " &
                            "LOT.fldMSARinseFlush, " &
                            "[KILL].fldKillWeight, " &
                            "LOT.fldMSAHungMethod, " &
                            "[KILL].fldMSAHumpHeight, " &
                            "[KILL].fldMSAOSS, " &
                            "[KILL].fldMSAMB, " &
                            "[KILL].fldMSARibFat, " &
                            "[KILL].fldMSAPHU, " &
                            "[KILL].fldMSALoinTemp, " &
                            "[KILL].fldMSAMeatColour, " &
                            "[KILL].fldMSAFatColour " &
                            "FROM [KILL] INNER JOIN " &
                            "LOT ON [KILL].fldLotID = LOT.fldLotID " &
                            "WHERE ([KILL].fldKillNumber = @fldKillNumber)"

                Dim ds As DataSet
                Using sqlCommand As New SqlCommand(strSQL, SqlConnection)
                    sqlCommand.Parameters.AddWithValue("@fldKillNumber", lngKillNumber)
                    Dim sqlDataAdapter As New SqlDataAdapter(sqlCommand)
                    ds = New DataSet()
                    sqlDataAdapter.Fill(ds, "tTransactions")
                End Using

                ' Each row is graded in turn. When there is more than one row, the last row's
                ' boning group is the one returned.
                For Each myRow As DataRow In ds.Tables(0).Rows
                    KillDate = myRow("fldKillDate")
                    lngKillNumber = myRow("fldKillNumber")
                    g_strBreedby = myRow("fldMSABreedPerc")
                    g_strSex = myRow("fldKillSex")
                    ' Any non-zero flag becomes "Y" and 0 becomes "N". The same mapping is used
                    ' for the next three lot flags.
                    g_strHGP = IIf(myRow("fldMSAHGPStatus") = 0, "N", "Y")
                    g_strMFV = IIf(myRow("fldMSAMilkFedVealer") = 0, "N", "Y")
                    g_strSaleyard = IIf(myRow("fldMSASaleyard") = 0, "N", "Y")
                    g_strRinseFlush = IIf(myRow("fldMSARinseFlush") = 0, "N", "Y")
                    g_decCarcaseWeight = myRow("fldKillWeight")
                    g_strHang = myRow("fldMSAHungMethod")
                    g_decHumpHeight = myRow("fldMSAHumpHeight")
                    g_decOSS = myRow("fldMSAOSS")
                    g_decMB = myRow("fldMSAMB")
                    g_RibFat = myRow("fldMSARibFat")
                    g_decPH = myRow("fldMSAPHU")
                    ' Format rounds to one decimal through a string, so 7.26 becomes "7.3" and
                    ' then 7.3 as a Decimal.
                    g_decLoinTemp = Format(myRow("fldMSALoinTemp"), "0.0")

                    'boning group
                    strMSARuleGroup = "0"
                    strMeatColour = myRow("fldMSAMeatColour")
                    strFatColour = myRow("fldMSAFatColour")

                    ' Returns a comma list of grade method IDs, such as "1,3", that
                    ' MSACutCookGrading tries in that order.
                    strGroupIndicator = MSAFilterGrading(SqlConnection, g_decCarcaseWeight, g_RibFat, g_decOSS, strMeatColour, strFatColour)


                    'Grading
                    boningGroup = MSACutCookGrading(SqlConnection, _
                                g_strBreedby, _
                                g_strSex, _
                                g_strHGP, _
                                g_strMFV, _
                                g_strWagyu, _
                                g_strSaleyard, _
                                g_strRinseFlush, _
                                g_decCarcaseWeight, _
                                g_strHang, _
                                g_decHumpHeight, _
                                g_decOSS, _
                                g_decMB, _
                                g_RibFat, _
                                g_decPH, _
                                g_decLoinTemp, _
                                lngKillNumber, _
                                strGroupIndicator, dsCutCook)


                    'Update the Kill Table with MSABoningGroup
                    If CheckIfBodyIsGradeable(SqlConnection, lngKillNumber) Then

                        ' Writes the group chosen by MSACutCookGrading, which may itself be 99
                        ' when no grade method passed.
                        clsPcsKill.Update(SqlConnection, lngKillNumber, New SqlParameter("@fldMSABoningGroup", boningGroup))

                    End If

                Next myRow

                SqlConnection.Close()
            End Using
        Catch ex As Exception
            Logging.LogException(ex, "Grade")
            boningGroup = 0
        End Try
        ' The Integer is converted implicitly to the String return type; for example, 3 becomes
        ' "3".
        Return boningGroup
    End Function

    ''' <summary>
    ''' Checks the kill's loin temperature, pH and fat against limits held in CONFIG and appends
    ''' grade codes for pH (4) and fat (1). It requests boning group 99 when a check fails or the
    ''' kill already carries a grade code.
    ''' </summary>
    Friend Shared Function CheckIfBodyIsGradeable(ByVal SqlConnection As SqlConnection, ByVal lngKillNumber As Long) As Boolean

        Dim bIsGradeable As Boolean
        Dim strSQL As String
        Dim ds, ConfigDS As DataSet
        Dim drrBodyFilters() As DataRow

        Try

            ' Starts as True, and any failed test sets it to False. The tests do not stop early,
            ' so both a pH failure and a fat failure each append their code.
            bIsGradeable = True

            ' The whole CONFIG table is loaded once, and each limit is then looked up in memory
            ' with DataTable.Select.
            strSQL = "SELECT fldConfigKey, fldConfigValue, ConfigDescription " & _
                     "From CONFIG"
            Using SqlCommand As New SqlCommand(strSQL, SqlConnection)
                Dim SqlDataAdapter As New SqlDataAdapter(SqlCommand)
                ConfigDS = New DataSet()
                SqlDataAdapter.Fill(ConfigDS, "CONFIG")
            End Using

            strSQL = "SELECT fldMSALoinTemp, fldMSAPHU, fldKillFatScore, fldMSARibFat " & _
                     "FROM [KILL] WHERE (fldKillNumber = @fldKillNumber)"

            Using SqlCommand As New SqlCommand(strSQL, SqlConnection)
                SqlCommand.Parameters.AddWithValue("@fldKillNumber", lngKillNumber)
                Dim SqlDataAdapter As New SqlDataAdapter(SqlCommand)
                ds = New DataSet()
                SqlDataAdapter.Fill(ds, "tTransactions")
            End Using

            For Each row As DataRow In ds.Tables(0).Rows

                ' A null loin temperature skips the temperature limit. The pH check below is
                ' likewise skipped for a null pH.
                If row("fldMSALoinTemp") IsNot DBNull.Value Then
                    ' CONFIG must hold MSAMaxTemp, MSAMaxPH, MSAUseP8 and MSAMinFat. A missing key,
                    ' like a null fat value, throws, and the body then counts as not gradeable,
                    ' without the 99 update.
                    drrBodyFilters = ConfigDS.Tables(0).Select("fldConfigKey = 'MSAMaxTemp'")
                    ' For example, with MSAMaxTemp at 7 and a loin temperature of 7.5, the body
                    ' fails. No grade code is recorded for temperature.
                    If CDec(row("fldMSALoinTemp")) > CDec(drrBodyFilters(0)("fldConfigValue")) Then
                        bIsGradeable = False
                    End If

                End If

                If row("fldMSAPHU") IsNot DBNull.Value Then
                    drrBodyFilters = ConfigDS.Tables(0).Select("fldConfigKey = 'MSAMaxPH'")
                    ' For example, with MSAMaxPH at 5.7, a pH of 5.75 fails and grade code 4 is
                    ' appended.
                    If CDec(row("fldMSAPHU")) > CDec(drrBodyFilters(0)("fldConfigValue")) Then
                        bIsGradeable = False
                        UpdateMSAGradeCode(SqlConnection, lngKillNumber, 4)

                    End If

                End If

                ' Bodies with fat below MSAMinFat are not gradable (fat score if MSAUseP8 = True, otherwise rib fat)
                drrBodyFilters = ConfigDS.Tables(0).Select("fldConfigKey = 'MSAUseP8'")
                ' The comparison ignores case, so "True", "TRUE" and "true" all choose the
                ' fat-score test.
                If UCase(drrBodyFilters(0)("fldConfigValue")) = "TRUE" Then
                    drrBodyFilters = ConfigDS.Tables(0).Select("fldConfigKey = 'MSAMinFat'")
                    ' The fat limit is read as an Integer. With MSAMinFat at 3, a fat score of 2
                    ' fails and grade code 1 is appended.
                    If row("fldKillFatScore") < CInt(drrBodyFilters(0)("fldConfigValue")) Then
                        bIsGradeable = False
                        UpdateMSAGradeCode(SqlConnection, lngKillNumber, 1)
                    End If

                Else
                    drrBodyFilters = ConfigDS.Tables(0).Select("fldConfigKey = 'MSAMinFat'")
                    ' The same limit is applied to rib fat when MSAUseP8 is not "TRUE".
                    If row("fldMSARibFat") < CInt(drrBodyFilters(0)("fldConfigValue")) Then
                        bIsGradeable = False
                        UpdateMSAGradeCode(SqlConnection, lngKillNumber, 1)
                    End If

                End If

            Next

            ' Or evaluates both sides, so GetKillGradeCode is called even when the body has
            ' already failed. A kill with an earlier grade code gets 99 even when every check
            ' passed now, and True is still returned.
            If bIsGradeable = False Or GetKillGradeCode(lngKillNumber) > 0 Then
                UpdateMSABoningGroup(lngKillNumber, "99")
            End If

        Catch ex As Exception
            Logging.LogException(ex, "CheckIfBodyIsGradeable")
            ' An exception, including a missing CONFIG key, makes the body not gradeable. Any
            ' updates already made are not undone.
            bIsGradeable = False
        End Try

        Return bIsGradeable

    End Function

    ''' <summary>
    ''' Records a grade code on the kill. A code of 0 overwrites the stored value. Any other code is
    ''' appended as decimal digits unless the stored value's digits already contain it.
    ''' </summary>
    Friend Shared Sub UpdateMSAGradeCode(ByVal SQLConnection As SqlConnection, ByVal lngKillNumber As Long, ByVal intGradeCode As Integer)
        Try
            Dim strSQL As String = ""
            ' Code 0 is the only path that uses the @fldMSAGradeCode parameter, and it replaces
            ' whatever was stored.
            If intGradeCode = 0 Then
                strSQL = "UPDATE [KILL] SET fldMSAGradeCode = @fldMSAGradeCode WHERE ([KILL].fldKillNumber = @fldKillNumber)"
            Else
                'Append Grade Code
                Dim intOldGradeCode As Integer = GetGradeCode(SQLConnection, lngKillNumber)
                ' InStr matches the new code as a substring of the old one. With a stored 41,
                ' adding 1 or 4 does nothing, while adding 2 stores 412.
                If InStr(intOldGradeCode.ToString, intGradeCode.ToString) <= 0 Then
                    ' The new value is built by joining the two numbers as text and converting the
                    ' result back to Integer; for example, 4 and 1 give 41.
                    strSQL = "UPDATE [KILL] SET fldMSAGradeCode = " & CInt(intOldGradeCode.ToString & intGradeCode.ToString) & " WHERE ([KILL].fldKillNumber = " & lngKillNumber & ")"
                End If
            End If

            ' An empty statement means the code was already present, so nothing is executed.
            If Not String.IsNullOrEmpty(strSQL) Then
                Using SqlCommand As New SqlCommand(strSQL, SQLConnection)
                    SqlCommand.Parameters.AddWithValue("@fldKillNumber", lngKillNumber)
                    SqlCommand.Parameters.AddWithValue("@fldMSAGradeCode", intGradeCode)
                    SqlCommand.ExecuteNonQuery()
                End Using
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the kill's fldMSAGradeCode. It returns 0 when the kill has no row, the value is null
    ''' or the read throws. If several rows match, the last non-null one is returned.
    ''' </summary>
    Friend Shared Function GetGradeCode(ByVal SqlConnection As SqlConnection, ByVal lngKillNumber As Long) As Integer
        Dim intReturnGradeCode As Integer
        Dim strSQL As String

        Try
            intReturnGradeCode = 0
            strSQL = "SELECT fldMSAGradeCode FROM [KILL] WHERE ([KILL].fldKillNumber = @fldKillNumber)"
            Using SqlCommand As New SqlCommand(strSQL, SqlConnection)
                SqlCommand.Parameters.AddWithValue("@fldKillNumber", lngKillNumber)
                Dim SqlDataReader As SqlClient.SqlDataReader = SqlCommand.ExecuteReader
                While SqlDataReader.Read()
                    If SqlDataReader.Item(0) IsNot DBNull.Value Then
                        intReturnGradeCode = SqlDataReader.Item(0)
                    End If
                End While
                SqlDataReader.Close()
            End Using
        Catch ex As Exception

        End Try

        Return intReturnGradeCode

    End Function

#End Region

#Region "V4"

    ''' <summary>
    ''' Returns the IDs of grade method groups 1 to 5 whose filter rows all accept the carcase, as a
    ''' comma list in ascending order, such as "2,3,5". It returns "4,5" when none accepts it.
    ''' </summary>
    Public Shared Function MSAFilterGrading(ByVal SQLConnection As SqlConnection, _
                                    ByVal vHSCW As Decimal, _
                                    ByVal vRibFat As Decimal, _
                                    ByVal decOssification As Decimal, _
                                    ByVal strMeatColour As String, _
                                    ByVal strFatColour As String) As String

        Dim iGroupID As Integer
        Dim strGroupID As String
        Dim bIsDataValid As Boolean
        Dim strList() As String
        Dim bIsExists As Boolean
        Dim DRR() As DataRow
        Dim i, j As Integer

        ' The filter rows are read once, and each group's rows are then selected from this
        ' in-memory table.
        Dim dsData As DataSet = clsPCSMSAFilters.GetDataSet(SQLConnection)

        ' A group with no filter rows is never rejected, so it always appears in the result.
        For iGroupID = 1 To 5

            bIsDataValid = True

            ' The first failed filter ends the inner loop through Exit For and leaves bIsDataValid
            ' False for this group.
            DRR = dsData.Tables(0).Select("MSAFiltersGroupID = " & iGroupID)

            For i = 0 To DRR.Length - 1

                ' Check That HSCW is Within Limits
                If DRR(i)("MSAFiltersField") = "totalhscw" Then
                    ' The weight filter ignores its stored value and uses fixed bounds of 230 to
                    ' 320, both inclusive; a weight of 320 passes and 321 fails.
                    If vHSCW < 230 Or vHSCW > 320 Then
                        bIsDataValid = False
                        Exit For
                    End If
                End If

                ' Check That Ribfat <= MSAFilterValue
                If DRR(i)("MSAFiltersField") = "ribfatcold" Then
                    ' The stored value is an upper limit, and equality passes. With a limit of 10,
                    ' a rib fat of 10 is accepted and 11 is not.
                    If (vRibFat > DRR(i)("MSAFiltersValue")) Then
                        bIsDataValid = False
                        Exit For
                    End If
                End If

                ' Check That OSS <= MSAFilterValue
                If DRR(i)("MSAFiltersField") = "ossificationcold" Then
                    If (decOssification > DRR(i)("MSAFiltersValue")) Then
                        bIsDataValid = False
                        Exit For
                    End If
                End If

                If DRR(i)("MSAFiltersField") = "meatcolour" Then
                    bIsExists = False
                    ' The list entries are compared without case but otherwise exactly as split,
                    ' with no trimming. Meat colour must equal one of the entries in full.
                    strList = Split(DRR(i)("MSAFiltersValue"), ",")
                    For j = 0 To strList.Length - 1
                        If UCase(strList(j)) = UCase(strMeatColour) Then
                            bIsExists = True
                        End If
                    Next

                    If bIsExists = False Then
                        bIsDataValid = False
                        Exit For
                    End If
                End If

                If DRR(i)("MSAFiltersField") = "fatcolour" Then
                    bIsExists = False
                    strList = Split(DRR(i)("MSAFiltersValue"), ",")
                    For j = 0 To strList.Length - 1
                        If UCase(strList(j)) = UCase(strFatColour) Then
                            bIsExists = True
                        End If
                    Next
                    If bIsExists = False Then
                        bIsDataValid = False
                        Exit For
                    End If
                End If

            Next

            ' The Integer group number is turned into text by the assignment or the concatenation,
            ' which builds values such as "1" and then "1,3".
            If bIsDataValid = True Then
                If String.IsNullOrEmpty(strGroupID) Then
                    strGroupID = iGroupID
                Else
                    strGroupID += "," & iGroupID
                End If
            End If

        Next iGroupID

        ' If no group accepts the carcase, groups 4 and 5 are returned as the fallback.
        If String.IsNullOrEmpty(strGroupID) Then strGroupID = "4,5"

        Return strGroupID

    End Function

    ''' <summary>
    ''' Returns the star rating from 2 to 5 for one cut/cook at a given number of days aged. It sums
    ''' coefficient-weighted terms taken from the matching row of g_dsCutCook and compares the total
    ''' with fixed cut-offs. It returns 0 when no row matches, or when an exception occurs before
    ''' the first star is set.
    ''' </summary>
    Public Shared Function MSAGradingPerRecord(ByVal intGradeMethod As Integer, _
                                               ByVal strCutType As String, _
                                               ByVal strCookType As String, _
                                               ByVal strEpbi As String, _
                                               ByVal strSex As String, _
                                               ByVal strHGP As String, _
                                               ByVal strMFV As String, _
                                               ByVal strWagyu As String, _
                                               ByVal strSaleYard As String, _
                                               ByVal strRinseFlush As String, _
                                               ByVal decHSCW As Decimal, _
                                               ByVal strHang As String, _
                                               ByVal decHump As Decimal, _
                                               ByVal decOssification As Decimal, _
                                               ByVal decMsaMarbling As Decimal, _
                                               ByVal decRibFat As Decimal, _
                                               ByVal decpH As Decimal, _
                                               ByVal decUtemp As Decimal, _
                                               ByVal decDaysAged As Decimal, _
                                               ByVal lngKillNumber As Long, _
                                               ByVal g_dsCutCook As DataSet) As Integer

        Dim dblMsaMarblingForGrading As Double
        Dim decPelvicFat As Decimal
        Dim decPelvicFatForGrading As Decimal
        Dim decMarblingY As Decimal
        Dim decIntramuscularWagyuScore As Decimal
        Dim dblIntramuscularFat As Double
        Dim decExcessRibFatScore As Decimal
        Dim decExcessRibFatBodyScore As Decimal
        Dim decphScore As Decimal
        Dim decloinTempStandardized As Decimal
        Dim decHGPScore As Decimal
        Dim decMFVScore As Decimal
        Dim decSaleyardScore As Decimal
        Dim decCalculatedAgingScore As Decimal
        Dim decCalculatedCookGrade As Decimal
        Dim dblRibEyeAreaTotalBody As Double
        Dim dblRibEyeAreaForGrading As Double
        Dim decCooksHangingFTForPD As Decimal
        Dim decRBIForExcessRibFat As Decimal
        Dim decHSCWForExcessRibFat As Decimal
        Dim dcmCAL As Decimal
        Dim decCutCookGrade As Decimal
        Dim decFiveStarCutOff As Decimal
        Dim decFourStarCutOff As Decimal
        Dim decThreeStarCutOff As Decimal
        Dim intStars As Integer
        Dim bGradeInBulkMode As Boolean = False
        Dim bGradeInBulkModeForRib As Boolean = False

        Try

            ' Bulk mode ossification adjustment
            If bGradeInBulkMode = True Then
                decOssification += 10
            End If

            ' Grade Body in Bulk Mode Adjustment
            If bGradeInBulkModeForRib = True Then
                If UCase(strSex) = "F" Then
                    decRibFat = Math.Round(Math.Max(-4.3 + 0.4 * CDbl(dcmCAL) + 0.03 * CDbl(decHSCW), 0), 0)
                Else
                    decRibFat = Math.Round(Math.Max(-1.7 + 0.4 * CDbl(dcmCAL) + 0.01 * CDbl(decHSCW), 0), 0)
                End If

                If dcmCAL < 5 Then decRibFat = Math.Max(0D, Math.Min(2D, decRibFat))

            End If

            'Calculate Carcase filters.Carcase Weight
            If UCase(strRinseFlush) = "Y" Then
                Dim decHSCWTemp As Decimal = decHSCW - 1
            End If

            'Calculate Carcase filters.Carcase Weight

            If UCase(strRinseFlush) = "Y" Then
                ' The weight term is centred on 280 and scaled by 100, with rinse-flushed bodies
                ' reduced by 2.5% first. HSCW 300 gives (300 − 7.5 − 280)/100 = 0.125 with rinse
                ' flush and 0.2 without.
                decHSCWForExcessRibFat = ((decHSCW * 1) - 0.025 * decHSCW - 280) / 100
            Else
                decHSCWForExcessRibFat = (decHSCW - 280) / 100
            End If

            ' Calculate Carcase filters.Marbling
            If decOssification < 201 Then
                ' Ossification is turned into a power curve of (OSS/100 − 1), with exponent 0.6 up
                ' to 200 and 0.4 above. The fixed constant is then subtracted. OSS 170 gives
                ' 0.7^0.6 − 0.57708 ≈ 0.230.
                dblIntramuscularFat = ((decOssification / 100) - 1) ^ 0.6 - 0.5770799623628855
            Else
                dblIntramuscularFat = ((decOssification / 100) - 1) ^ 0.4 - 0.5770799623628855
            End If
            ' FormatNumber rounds to 15 decimals by producing a string, which is converted back to
            ' Double on assignment. The same round trip follows most of the terms below.
            dblIntramuscularFat = FormatNumber(dblIntramuscularFat, 15)

            ' Combines the ossification term, the weight term and their product with fixed
            ' weights. The result scales each cut/cook's "ucb" coefficient below.
            dblMsaMarblingForGrading = (-5.19 * dblIntramuscularFat) + (0.74 * CDbl(decHSCWForExcessRibFat)) + (1.28 * CDbl(decHSCWForExcessRibFat) * dblIntramuscularFat)
            dblMsaMarblingForGrading = FormatNumber(dblMsaMarblingForGrading, 15)

            Dim drrCutCook() As DataRow

            ' The cut code and cook code are joined and matched with LIKE. Every matching row
            ' recomputes intStars, so the last match decides the result, and no match leaves 0.
            drrCutCook = g_dsCutCook.Tables(0).Select("CutCooks Like '" & strCutType & strCookType & "'")

            For Each rowDR As DataRow In drrCutCook

                ' Hanging method score
                Select Case UCase(strHang)
                    Case "AT"
                        decPelvicFatForGrading = 0
                    Case "TC"
                        decPelvicFatForGrading = rowDR("tl") * 0.5
                    Case "TL"
                        decPelvicFatForGrading = rowDR("tl")
                    Case "TX"
                        decPelvicFatForGrading = rowDR("tx")
                    Case "SS"
                        decPelvicFatForGrading = rowDR("tx")
                    Case Else
                        decPelvicFatForGrading = 1
                End Select

                ' Cooks SC1, SC2 and SVD read the "sc" columns and other cooks read the "nsc"
                ' columns. Hang codes TC, TL, TX and SS select the "tz" pair, and anything else,
                ' including "AT", selects the "at" pair.
                If UCase(rowDR("cook")) = "SC1" Or UCase(rowDR("cook")) = "SC2" Or UCase(rowDR("cook")) = "SVD" Then
                    If UCase(strHang) = "TC" Or UCase(strHang) = "TL" Or UCase(strHang) = "TX" Or UCase(strHang) = "SS" Then
                        decPelvicFat = rowDR("tzsc")
                    Else
                        decPelvicFat = rowDR("atsc")
                    End If
                Else
                    If UCase(strHang) = "TC" Or UCase(strHang) = "TL" Or UCase(strHang) = "TX" Or UCase(strHang) = "SS" Then
                        decPelvicFat = rowDR("tznsc")
                    Else
                        decPelvicFat = rowDR("atnsc")
                    End If
                End If

                decExcessRibFatScore = dblMsaMarblingForGrading * rowDR("ucb")
                decExcessRibFatScore = FormatNumber(decExcessRibFatScore, 15)

                If UCase(strRinseFlush) = "Y" Then
                    ' Hump height less a tenth of the weight. Hump 70 with HSCW 294 and no rinse
                    ' flush gives 70 − 29.4 = 40.6; with rinse flush, the weight is first reduced
                    ' by 2.5%.
                    decRBIForExcessRibFat = decHump - 0.1 * ((decHSCW * 1) - 0.025 * decHSCW)
                Else
                    decRBIForExcessRibFat = decHump - (0.1 * decHSCW)
                End If

                Dim dblRibeyeAreaMale As Double
                Dim decDentalDeviation As Decimal
                Dim decMarblingMale As Decimal
                Dim decMarblingHeifer As Decimal
                Dim decPelvicFatBovineScore As Decimal

                If UCase(strSex) = "M" Then
                    ' A logistic curve of that value with a sex-specific intercept. For a male at
                    ' 40.6, the curve is e^−1.033/(1 + e^−1.033) ≈ 0.263. Only the M, F and B
                    ' codes assign a value here.
                    dblRibeyeAreaMale = Math.Exp(-4.2967 + 0.080387 * decRBIForExcessRibFat) / (1 + Math.Exp(-4.2967 + 0.080387 * decRBIForExcessRibFat))
                ElseIf UCase(strSex) = "F" Then
                    dblRibeyeAreaMale = Math.Exp(-3.2466 + 0.080387 * decRBIForExcessRibFat) / (1 + Math.Exp(-3.2466 + 0.080387 * decRBIForExcessRibFat))
                ElseIf UCase(strSex) = "B" Then
                    dblRibeyeAreaMale = Math.Exp(-7.9656 + 0.080387 * decRBIForExcessRibFat) / (1 + Math.Exp(-7.9656 + 0.080387 * decRBIForExcessRibFat))
                End If

                dblRibeyeAreaMale = FormatNumber(dblRibeyeAreaMale, 15)

                ' The two ossification curves are non-zero only for sex "B", starting at OSS 120
                ' and 140. They are later blended by the logistic value above.
                If UCase(strSex) = "B" And decOssification >= 120 Then
                    decMarblingMale = 15.845 * ((decOssification - 112) / 144) ^ 1.6
                Else
                    decMarblingMale = 0
                End If
                decMarblingMale = FormatNumber(decMarblingMale, 15)


                If UCase(strSex) = "B" And decOssification >= 140 Then
                    decMarblingHeifer = 14.532 * ((decOssification - 136) / 144) ^ 1.6
                Else
                    decMarblingHeifer = 0
                End If
                decMarblingHeifer = FormatNumber(decMarblingHeifer, 15)


                ' Calculate Sex Score
                If UCase(strSex) = "M" Then
                    decPelvicFatBovineScore = 0
                ElseIf UCase(strSex) = "F" Then
                    decPelvicFatBovineScore = rowDR("fsx")
                ElseIf UCase(strSex) = "B" Then
                    ' For "B", the two curves are weighted by the logistic value and its
                    ' complement, negated and scaled by "bpb". For "F", the value comes straight
                    ' from "fsx", and "M" contributes 0.
                    decPelvicFatBovineScore = -(dblRibeyeAreaMale * decMarblingHeifer + (1 - dblRibeyeAreaMale) * decMarblingMale) * rowDR("bpb")
                End If
                decPelvicFatBovineScore = FormatNumber(decPelvicFatBovineScore, 15)

                ' Calculate Marbling Score
                If intGradeMethod = 5 Then
                    decMarblingY = -160 * rowDR("xmbb")

                ElseIf decMsaMarbling < 400 Then
                    decMarblingY = (decMsaMarbling - 260) * rowDR("xmbb")
                Else
                    decMarblingY = (140 + (800 * (decMsaMarbling - 400)) / (decMsaMarbling + 400)) * rowDR("xmbb")
                End If
                decMarblingY = FormatNumber(decMarblingY, 15)

                ' A piecewise curve of the logistic value: 0.26 gives 0.0676, 0.6 gives 0.36 +
                ' 0.01 = 0.37, and 0.8 gives 0.8 − 2·0.04 = 0.72.
                If dblRibeyeAreaMale > 0.75 Then
                    dblRibEyeAreaTotalBody = dblRibeyeAreaMale - 2 * (dblRibeyeAreaMale - 1) ^ 2
                ElseIf dblRibeyeAreaMale > 0.5 Then
                    dblRibEyeAreaTotalBody = (dblRibeyeAreaMale ^ 2 + (dblRibeyeAreaMale - 0.5) ^ 2)
                Else
                    dblRibEyeAreaTotalBody = dblRibeyeAreaMale ^ 2
                End If
                dblRibEyeAreaTotalBody = FormatNumber(dblRibEyeAreaTotalBody, 15)

                ' Only an Epbi of exactly "0" uses the piecewise curve; any other text uses the
                ' raw logistic value.
                If strEpbi = "0" Then
                    dblRibEyeAreaForGrading = dblRibEyeAreaTotalBody
                Else
                    dblRibEyeAreaForGrading = dblRibeyeAreaMale
                End If
                dblRibEyeAreaForGrading = FormatNumber(dblRibEyeAreaForGrading, 15)

                ' (|x| + x)/2 keeps only the positive part of the log, so the term is 0 until the
                ' value exceeds the sex's divisor. A male at 80 gives ln(80/53.45) ≈ 0.403, and a
                ' male at 40.6 gives 0.
                If decRBIForExcessRibFat > 0 Then
                    If UCase(strSex) = "M" Then
                        decDentalDeviation = (Math.Abs(Math.Log(decRBIForExcessRibFat / 53.45)) + Math.Log(decRBIForExcessRibFat / 53.45)) / 2
                    ElseIf UCase(strSex) = "F" Then
                        decDentalDeviation = (Math.Abs(Math.Log(decRBIForExcessRibFat / 40.39)) + Math.Log(decRBIForExcessRibFat / 40.39)) / 2
                    ElseIf UCase(strSex) = "B" Then
                        decDentalDeviation = (Math.Abs(Math.Log(decRBIForExcessRibFat / 99.09)) + Math.Log(decRBIForExcessRibFat / 99.09)) / 2
                    End If
                Else
                    decDentalDeviation = 0
                End If
                decDentalDeviation = FormatNumber(decDentalDeviation, 15)

                ' This term and the pelvic-fat, sex and marbling terms each draw on a different
                ' coefficient column of the same cut/cook row.
                decCooksHangingFTForPD = (dblRibEyeAreaForGrading * rowDR("vbib")) + (decDentalDeviation * rowDR("xhcwb"))
                decCooksHangingFTForPD = FormatNumber(decCooksHangingFTForPD, 15)

                ' The "iw" term applies only when Epbi is "0" and the Wagyu flag is "Y".
                If strEpbi = "0" And UCase(strWagyu) = "Y" Then
                    decIntramuscularWagyuScore = rowDR("iw")
                Else
                    decIntramuscularWagyuScore = 0
                End If

                ' Calculate Excess Rib Fat Score
                If decRibFat > 5 Then
                    decExcessRibFatBodyScore = (10 * Math.Sqrt(decRibFat / 5) - 10) * rowDR("erfb")
                ElseIf decRibFat > 0.1 Then
                    decExcessRibFatBodyScore = (decRibFat - 5) * rowDR("erfb")
                Else
                    decExcessRibFatBodyScore = 0
                End If
                decExcessRibFatBodyScore = FormatNumber(decExcessRibFatBodyScore, 15)

                ' Calculate pH Score
                If intGradeMethod = 5 Then
                    decphScore = rowDR("pHub") * 0.20000000000000107
                Else
                    decphScore = rowDR("pHub") * (-0.025 + 10 * (decpH - 5.55) ^ 2)
                End If
                decphScore = FormatNumber(decphScore, 15)

                decloinTempStandardized = decUtemp

                ' Calculate HGP Score
                If UCase(strHGP) = "Y" Or UCase(strHGP) = "YES" Then
                    decHGPScore = rowDR("hgp")
                Else
                    decHGPScore = 0
                End If
                decHGPScore = FormatNumber(decHGPScore, 15)

                ' Calculate MFV Score
                If UCase(strMFV) = "Y" Then
                    decMFVScore = rowDR("mfvb")
                Else
                    decMFVScore = 0
                End If

                ' Calculate Saleyard Score
                If UCase(strSaleYard) = "Y" Then
                    decSaleyardScore = rowDR("sydb")
                Else
                    decSaleyardScore = 0
                End If

                ' Calculate Age Score
                If decDaysAged < 20 Then
                    decCalculatedAgingScore = decDaysAged - 5
                Else
                    decCalculatedAgingScore = 35 - 20 * Math.Exp(-(decDaysAged - 20) / 20)
                End If

                ' The hang term plus the ageing score times the cook's pelvic-fat coefficient.
                ' This is the only term that changes with days aged, so it alone moves the stars
                ' between the 0-day and max-day calls.
                decCalculatedCookGrade = decPelvicFatForGrading + decPelvicFat * decCalculatedAgingScore

                ' Calculate Cutcook Grade Score
                decCutCookGrade = rowDR("mq0") + decCalculatedCookGrade + _
                                   decExcessRibFatScore + _
                                   decPelvicFatBovineScore + _
                                   decMarblingY + _
                                   decCooksHangingFTForPD + _
                                   decIntramuscularWagyuScore + _
                                   decExcessRibFatBodyScore + _
                                   decphScore + _
                                   decHGPScore + _
                                   decMFVScore - _
                                   decSaleyardScore

                'Format
                decCutCookGrade = FormatNumber(decCutCookGrade, 15)

                ' Each cut-off must be strictly exceeded. A total of 70 gives 4 stars, exactly
                ' 63.5 gives 3, and anything at or below 45.5 stays at 2.
                decFiveStarCutOff = 76.5D
                decFourStarCutOff = 63.5D
                decThreeStarCutOff = 45.5D
                intStars = 2
                If decCutCookGrade > decFiveStarCutOff Then
                    intStars = 5
                ElseIf decCutCookGrade > decFourStarCutOff Then
                    intStars = 4
                ElseIf decCutCookGrade > decThreeStarCutOff Then
                    intStars = 3
                End If

            Next rowDR

        Catch ex As Exception

        End Try

        ' After an exception inside the loop, the stars from the last completed row are returned,
        ' or 0 if none completed.
        Return intStars

    End Function

    ''' <summary>
    ''' For each grade method in strMSAGroupID, rates every cut/cook of dsCutCook at 0 days, at a
    ''' maximum day and at the first day the rating changes, and stores one MSACalc row per pair. It
    ''' then returns the first method whose results meet every active muscle threshold, or 99 when
    ''' none does.
    ''' </summary>
    Public Shared Function MSACutCookGrading(ByVal SqlConnection As SqlConnection, _
                                             ByVal vEpbi As String, _
                                             ByVal vSex As String, _
                                             ByVal vHGP As String, _
                                             ByVal vMFV As String, _
                                             ByVal vWagyu As String, _
                                             ByVal vSaleYard As String, _
                                             ByVal vRinseFlush As String, _
                                             ByVal vHSCW As Decimal, _
                                             ByVal vHang As String, _
                                             ByVal vHump As Decimal, _
                                             ByVal decOssification As Decimal, _
                                             ByVal vMsaMarbling As Decimal, _
                                             ByVal vRibFat As Decimal, _
                                             ByVal vpH As Decimal, _
                                             ByVal vUtemp As Decimal, _
                                             ByVal lngKillNumber As Long, _
                                             ByVal strMSAGroupID As String, _
                                             ByVal dsCutCook As DataSet) As Integer

        Dim rowIndex As Integer = 1
        Dim strCut As String
        Dim strCook As String
        Dim i, intGradeMethodID As Integer
        Dim _CutCookStarIndex As Integer
        Dim _0DayStar As Integer
        Dim _MaxDayStar As Integer
        Dim _CrossOverDay As Integer
        Dim sLevel As String
        Dim dtmStart As Date = Now
        Dim DRR() As DataRow
        Dim DS As DataSet
        Dim DSApplied As DataSet
        Dim dblApplied As Decimal
        Dim dblCalcResult As Decimal
        Dim blnPassed As Boolean
        Dim intAppliedBoningGroup As Integer
        Dim strID() As String
        Dim DRRApplied() As DataRow
        Dim Found As Boolean
        Dim col As DataColumn
        Dim Info As New AssemblyInfo()

        Try

            ' New result rows are added to this data set's first table, which is later bulk-copied
            ' to MSACalc and also filtered in memory for the pass check.
            DS = clsPCSMSACalc.GetDataSetInsert(SqlConnection)
            ' A list of "1,3" gives two passes through both loops below, first with method 1 and
            ' then with method 3.
            strID = Split(strMSAGroupID, ",")

            For i = 0 To strID.Length - 1

                ' The text ID is converted implicitly to Integer.
                intGradeMethodID = strID(i)

                For Each row As DataRow In dsCutCook.Tables(0).Rows

                    strCut = row("cut")
                    strCook = row("cook")
                    _CutCookStarIndex = 0

                    ' _CutCookStarIndex is passed as the days-aged argument, so this call rates
                    ' the cut/cook at 0 days.
                    _0DayStar = MSAGradingPerRecord(intGradeMethodID, _
                                                     strCut, _
                                                     strCook, _
                                                      vEpbi, _
                                                      vSex, _
                                                      vHGP, _
                                                      vMFV, _
                                                      vWagyu, _
                                                      vSaleYard, _
                                                      vRinseFlush, _
                                                      vHSCW, _
                                                      vHang, _
                                                      vHump, _
                                                      decOssification, _
                                                      vMsaMarbling, _
                                                      vRibFat, _
                                                      vpH, _
                                                      vUtemp, _
                                                      _CutCookStarIndex, _
                                                      lngKillNumber, dsCutCook)

                    ' TDR cooks are aged to 40 days and all others to 50; that day is both the
                    ' max-day rating point and the upper end of the crossover search.
                    If UCase(strCook) = "TDR" Then
                        _CutCookStarIndex = 40
                    Else
                        _CutCookStarIndex = 50
                    End If
                    _MaxDayStar = _CutCookStarIndex
                    _CrossOverDay = 0

                    Dim _tempStar As Integer = 0
                    Dim _tmpMaxDayStar As Integer
                    _tmpMaxDayStar = MSAGradingPerRecord(intGradeMethodID, _
                                                    strCut, _
                                                    strCook, _
                                                     vEpbi, _
                                                     vSex, _
                                                     vHGP, _
                                                     vMFV, _
                                                     vWagyu, _
                                                     vSaleYard, _
                                                      vRinseFlush, _
                                                      vHSCW, _
                                                      vHang, _
                                                      vHump, _
                                                      decOssification, _
                                                      vMsaMarbling, _
                                                      vRibFat, _
                                                      vpH, _
                                                      vUtemp, _
                                                      _CutCookStarIndex, _
                                                      lngKillNumber, dsCutCook)

                    ' The scan runs only when the ratings differ. Because the last day of the scan
                    ' reproduces the max-day rating, the scan finds a crossover day between 1 and
                    ' the maximum.
                    If (_0DayStar <> _tmpMaxDayStar) Then
                        For _CutCookStarIndex = 1 To _MaxDayStar
                            _tempStar = MSAGradingPerRecord(intGradeMethodID, _
                                                           strCut, _
                                                           strCook, _
                                                            vEpbi, _
                                                            vSex, _
                                                            vHGP, _
                                                            vMFV, _
                                                            vWagyu, _
                                                            vSaleYard, _
                                                             vRinseFlush, _
                                                             vHSCW, _
                                                             vHang, _
                                                             vHump, _
                                                             decOssification, _
                                                             vMsaMarbling, _
                                                             vRibFat, _
                                                             vpH, _
                                                             vUtemp, _
                                                             _CutCookStarIndex, _
                                                             lngKillNumber, dsCutCook)

                            ' The crossover is the first day whose rating differs from the 0-day
                            ' rating; for example, a rating that moves from 3 to 4 on day 12 gives
                            ' 12.
                            If (_0DayStar <> _tempStar) Then
                                _CrossOverDay = _CutCookStarIndex
                                Exit For
                            End If
                        Next
                    End If

                    Dim _tmpCutCookStarWBResultMin As Integer = 0

                    ' The stored result packs stars and the ageing crossover into one number. When
                    ' the max-day star is above 2 and equals the 0-day star, the result is stars ×
                    ' 100, e.g. 4 → 400. Otherwise it is max-day stars × 100 minus (crossover day
                    ' + 1), e.g. max 4 with a crossover on day 12 gives 387; a max-day star of 3
                    ' counts as 1 here, and is still saved as 3. A max-day star of 2 or less
                    ' leaves the result at 0.
                    If (_tmpMaxDayStar > 2) Then
                        If (_tmpMaxDayStar = _0DayStar) Then
                            _tmpCutCookStarWBResultMin = _0DayStar * 100
                        Else
                            _tmpCutCookStarWBResultMin = If(_tmpMaxDayStar = 3, 1, _tmpMaxDayStar) * 100 - (_CrossOverDay + 1)
                        End If
                    End If

                    ' Values just below a star boundary are raised to it. From 95 to 299, the
                    ' value becomes 300; 395 to 399 becomes 400; 495 to 499 becomes 500. So a
                    ' max-day rating of 4 with a crossover on day 3 gives 396, which becomes 400,
                    ' and a max-day rating of 3 with a crossover on day 5 gives 94, which is left
                    ' as it is.
                    If (_tmpCutCookStarWBResultMin > 94 And _tmpCutCookStarWBResultMin < 300) Then
                        _tmpCutCookStarWBResultMin = 300
                    ElseIf (_tmpCutCookStarWBResultMin > 394 And _tmpCutCookStarWBResultMin < 400) Then
                        _tmpCutCookStarWBResultMin = 400
                    ElseIf (_tmpCutCookStarWBResultMin > 494 And _tmpCutCookStarWBResultMin < 500) Then
                        _tmpCutCookStarWBResultMin = 500
                    End If


                    'Save Result to MSACalc
                    Dim DRNew As DataRow
                    DRNew = DS.Tables(0).NewRow()
                    Dim g_ID As Guid = System.Guid.NewGuid()

                    DRNew("MSACalcID") = g_ID
                    ' rowIndex counts across all methods and cut/cooks of this call, starting at
                    ' 1, so the indexes do not restart for each method.
                    DRNew("MSACalcIndex") = rowIndex
                    DRNew("MSACalcGradeMethod") = intGradeMethodID
                    DRNew("fldKillNumber") = lngKillNumber
                    ' The stored key is the cut code followed directly by the cook code. The pass
                    ' check below splits it again by taking the last three characters as the cook.
                    DRNew("MSACalcCutCook") = strCut & strCook
                    DRNew("MSACalc0DayStar") = _0DayStar
                    DRNew("MSACalcMaxDayStar") = _tmpMaxDayStar
                    DRNew("MSACalcCrossOverDay") = _CrossOverDay
                    DRNew("MSACalcResult") = _tmpCutCookStarWBResultMin
                    DRNew("MSACalcDate") = dtmStart
                    DRNew("MSACalcMachine") = "Web Service"
                    DRNew("MSACalcPCSVersion") = Info.Version
                    DRNew("MSACalcOperartor") = 0

                    ' The row is kept in memory even if the bulk copy below fails, so the pass
                    ' check still sees every result.
                    DS.Tables(0).Rows.Add(DRNew)
                    rowIndex += 1

                Next
            Next

            'FCR 2143
            Using bulkCopy As New SqlBulkCopy(SqlConnection)
                bulkCopy.DestinationTableName = "MSACalc"
                Try
                    ' A failed write is logged, and grading continues with the in-memory rows.
                    bulkCopy.WriteToServer(DS.Tables(0))
                Catch ex As Exception
                    Logging.LogException(ex, "MSACutCookGrading")
                End Try
            End Using


            ' Loads the active muscle thresholds sorted by boning group and muscle code. Each cut
            ' is looked up per grade method below.
            DSApplied = clsPCSMSABoningData.GetDataSetLikeSort("fldMSABoningGroupID, fldMSAMuscleCode", New SqlParameter("@fldMSABoningDataMuscleActive", True))
            For i = 0 To strID.Length - 1
                intAppliedBoningGroup = strID(i)

                blnPassed = True
                ' This filters the in-memory results just built, not the database, so only this
                ' call's rows for this kill and method are checked.
                DRR = DS.Tables(0).Select("(fldKillNumber = " & lngKillNumber & ") And (MSACalcGradeMethod = " & intAppliedBoningGroup & ")")

                'Loop through each cut/cook for this kill to determine if the body
                'is gradeable

                For Each row As DataRow In DRR

                    ' The cook is taken as the last three characters of the key and the cut as the
                    ' rest; for example, "XYZTDR" splits into cut "XYZ" and cook "TDR".
                    sLevel = Right(row("MSACalcCutCook"), 3)
                    strCook = UCase(sLevel)
                    strCut = Mid(row("MSACalcCutCook"), 1, row("MSACalcCutCook").ToString.Length - 3)

                    dblCalcResult = row("MSACalcResult")

                    ' The cut is matched with LIKE, and only an exact single match is compared. A
                    ' cut with no threshold row, or with several, does not affect the outcome.
                    DRRApplied = DSApplied.Tables(0).Select("(fldMSAMuscleCode LIKE '" & strCut & "')" & _
                                " And (fldMSABoningGroupID = " & intAppliedBoningGroup & ")")
                    If DRRApplied.Length = 1 Then
                        'check to see if column template exists
                        'if not we don't compare

                        Found = False
                        ' A cook without its own threshold column is skipped rather than failed.
                        For Each col In DSApplied.Tables(0).Columns
                            If UCase(col.ColumnName) = UCase("fldMSABoningDataMuscle" & strCook) Then
                                Found = True
                                Exit For
                            End If
                        Next
                        If Found = True Then
                            dblApplied = CDec(DRRApplied(0)("fldMSABoningDataMuscle" & strCook).ToString)

                            ' A threshold of 0 or less is not compared. Otherwise the packed
                            ' result must reach it; with a threshold of 387, a result of 400
                            ' passes and 300 fails.
                            If dblApplied > 0 Then
                                If dblCalcResult >= dblApplied Then
                                    blnPassed = True
                                Else
                                    blnPassed = False
                                    Exit For
                                End If
                            End If
                        End If

                    End If
                Next

                ' Grade methods are tried in the order the filter returned them, and the first one
                ' whose compared cut/cooks all pass is returned. When the last one fails too, the
                ' result is 99.
                If blnPassed = True Then
                    Exit For
                Else
                    ' A failed method that is not last falls through to the next ID in the list.
                    If i = strID.Length - 1 Then
                        intAppliedBoningGroup = 99
                    End If
                End If
            Next

        Catch ex As Exception
            ' If an exception occurs, the method returns the group reached so far, which is 0 if
            ' no method had been assigned.
            Logging.LogException(ex, "MSACutCookGrading")
        End Try
        ' Returns the first passing grade method ID from the filter list, or 99.
        Return intAppliedBoningGroup
    End Function

#End Region

End Class
