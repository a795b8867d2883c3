' Database and utility helpers for a plant control system: product, kill and configuration
' lookups, stock-level adjustment from goods received, goods despatched and sub-operation records,
' a log insert, a listing of top-level windows, and an error file writer. Most methods build SQL
' text, run it through ReturnSQLDatabaseTableDataset or SqlHelper, and read only the first row
' returned; on an exception they call LogException and return whatever default they had already
' assigned. The date-range processors select unprocessed header rows and hand each ID to a per-ID
' processor, which changes PRODUCT levels through UpdateProductLevelCount and then flags the
' header as processed. GetActiveProcesses and its callback share dtActiveProcesses, so the table
' must be stored there before the window enumeration starts. Option Strict Off lets DataRow items
' of type Object be multiplied, compared and assigned to typed results without explicit casts.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Text
Imports SerialNET
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient

Module mdlPlantControlSystemWebForms

    Private intTemp As Integer
    Private intProductCodeTemp As Integer
    ''' <summary>
    ''' Holds the table that GetActiveProcesses is filling so that the enumeration callback, which
    ''' receives only a handle and an integer, can add rows to it; it is replaced on every call, so
    ''' only one enumeration should be filling it at a time.
    ''' </summary>
    Private dtActiveProcesses As DataTable


    'CONSTANTS
    Public Const strConstGetWeightCommand As String = Chr(5)
    ''' <summary>
    ''' The terminator is the text "kg " followed by a carriage return and a line feed, five
    ''' characters in all.
    ''' </summary>
    Public Const strConstScaleEndString As String = "kg " & Chr(13) & Chr(10)
    Public Const strConstToledoScaleEndString As String = Chr(2)

    'DEFAULT MESSAGES
    Public Const strNotTaredMessage As String = "NOT TARED!"
    Public Const strNotStableMessage As String = "NOT STABLE!"

    ''' <summary>
    ''' Builds "DELETE " plus the given name, so a name such as PRODUCT removes every row of that
    ''' table; the name is inserted without quoting. The function has no declared return type and
    ''' assigns nothing, so callers get Nothing.
    ''' </summary>
    Public Function DeleteAllRecords(ByVal strTableName As String)
        Try
            Dim strConnection As String = My.Settings.ConnectionString
            Dim strSQL As String
            strSQL = "DELETE " & strTableName
            SqlHelper.ExecuteScalar(strConnection, CommandType.Text, strSQL)
        Catch ex As Exception
            LogException(ex, "DeleteAllRecords")
        End Try
    End Function

    ''' <summary>
    ''' Looks in PRODUCT first and returns its barcode whatever the packing code is. Only when there
    ''' is no PRODUCT row does it search PRODUCTSUB, matching the given packing code or
    ''' '[WHOLESALE]' when the packing code is empty. Example: code "A1" with packing "" and no
    ''' PRODUCT row queries PRODUCTSUB for fldProductCode2 'A1' and package '[WHOLESALE]'.
    ''' </summary>
    Public Function GetProductEANCode(ByVal strProductCode As String, ByVal strPackingCode As String) As String
        Try
            'REQ 7.2 : GET LINKED WHOLESALE PRODUCT NUMBER IF APPLICABLE : START
            Dim strSQL As String
            ' Set first so that a missing row, or an exception such as a null barcode that cannot
            ' convert to String, leaves the result as "".
            GetProductEANCode = ""
            ' Each single quote is doubled so that a code such as O'B becomes O''B inside the SQL
            ' literal.
            strSQL = "SELECT dbo.[PRODUCT].* FROM dbo.[PRODUCT] WHERE (fldProductCode = '" & Replace(strProductCode, "'", "''") & "')"
            Dim dsProduct As DataSet
            dsProduct = ReturnSQLDatabaseTableDataset(strSQL)
            If dsProduct.Tables(0).Rows.Count > 0 Then
                GetProductEANCode = dsProduct.Tables(0).Rows(0).Item("fldProductEANBarcode")
                ' Disposed only in this branch; the PRODUCTSUB branch disposes its own dataset
                ' below.
                dsProduct.Dispose()
            Else
                If strPackingCode <> "" Then
                    strSQL = "SELECT dbo.[PRODUCTSUB].fldProductEANBarcode2 FROM dbo.[PRODUCTSUB] WHERE (fldProductCode2 = '" & Replace(strProductCode, "'", "''") & "') AND (fldPackageCodeSub = '" & Replace(strPackingCode, "'", "''") & "')"
                Else
                    strSQL = "SELECT dbo.[PRODUCTSUB].fldProductEANBarcode2 FROM dbo.[PRODUCTSUB] WHERE (fldProductCode2 = '" & Replace(strProductCode, "'", "''") & "') AND (fldPackageCodeSub = '[WHOLESALE]')"
                End If

                dsProduct = ReturnSQLDatabaseTableDataset(strSQL)
                If dsProduct.Tables(0).Rows.Count > 0 Then
                    GetProductEANCode = dsProduct.Tables(0).Rows(0).Item("fldProductEANBarcode2")
                Else
                    GetProductEANCode = ""
                End If
                dsProduct.Dispose()
            End If
        Catch ex As Exception
            LogException(ex, "GetProductEANCode")
        End Try
    End Function

    ''' <summary>
    ''' Returns 98 percent of the recorded side weight, for example 100 kg on the right side gives
    ''' 98. Only "RGT" and "LFT" select a column; any other side, a missing kill or an error leaves
    ''' the result at 0.
    ''' </summary>
    Public Function GetKillColdWeight(ByVal lngKillNumber As Long, ByVal strSide As String) As Single
        Dim dsKill As DataSet
        Try
            GetKillColdWeight = 0
            Dim strSQL As String
            strSQL = "SELECT dbo.[KILL].* FROM dbo.[KILL] WHERE (fldKillNumber = " & lngKillNumber & ")"
            dsKill = ReturnSQLDatabaseTableDataset(strSQL)
            If dsKill.Tables(0).Rows.Count > 0 Then
                If strSide = "RGT" Then
                    GetKillColdWeight = dsKill.Tables(0).Rows(0).Item("fldKillRightSideWeight") * 0.98
                ElseIf strSide = "LFT" Then
                    GetKillColdWeight = dsKill.Tables(0).Rows(0).Item("fldKillLeftSideWeight") * 0.98
                End If
            End If
        Catch ex As Exception
            LogException(ex, "GetKillColdWeight")
        Finally
            dsKill.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' True when at least one KILL row has this number; no row or an error gives False.
    ''' </summary>
    Public Function CheckKillNumberValid(ByVal lngKillNumber As Long) As Boolean
        Dim dsKill As DataSet
        Try
            CheckKillNumberValid = False
            Dim strSQL As String
            strSQL = "SELECT dbo.[KILL].* FROM dbo.[KILL] WHERE (fldKillNumber = " & lngKillNumber & ")"
            dsKill = ReturnSQLDatabaseTableDataset(strSQL)
            If dsKill.Tables(0).Rows.Count > 0 Then
                CheckKillNumberValid = True
            End If
        Catch ex As Exception
            LogException(ex, "CheckKillNumberValid")
        Finally
            dsKill.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Takes the highest item ID for this delivery and adds one, so items 1, 2 and 5 give 6; gaps
    ''' below the maximum are never reused.
    ''' </summary>
    Public Function GetNextDeliveryItemID(ByVal lngDeliveryID As Long) As Long
        Dim dsDeliveryItem As DataSet
        Try
            ' This default is what the caller receives if the query or the addition throws.
            GetNextDeliveryItemID = 1
            Dim strSQL As String
            strSQL = "SELECT MAX(ID) AS MaxID FROM DELIVERYITEMS WHERE (fldDeliveryID = " & lngDeliveryID & ")"
            dsDeliveryItem = ReturnSQLDatabaseTableDataset(strSQL)
            If dsDeliveryItem.Tables(0).Rows.Count > 0 Then
                GetNextDeliveryItemID = dsDeliveryItem.Tables(0).Rows(0).Item(0) + 1
            End If
        Catch ex As Exception
            LogException(ex, "GetNextDeliveryItemID")
        Finally
            dsDeliveryItem.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Joins the kill to its lot and returns True only when fldLotServiceKill is present and True;
    ''' no matching kill, a null or false flag, or an error all give False.
    ''' </summary>
    Public Function CheckCarcassServiceKill(ByVal lngKillNumber As Long) As Boolean

        Try
            Dim strSQL As String
            Dim dsKill As New DataSet
            CheckCarcassServiceKill = False
            strSQL = "SELECT  LOT.fldLotServiceKill FROM [KILL] INNER JOIN LOT ON [KILL].fldLotID = LOT.fldLotID WHERE (fldKillNumber = " & lngKillNumber & ")"
            dsKill = ReturnSQLDatabaseTableDataset(strSQL)
            If dsKill.Tables(0).Rows.Count = 0 Then
                CheckCarcassServiceKill = False
            Else
                If Not IsDBNull(dsKill.Tables(0).Rows(0).Item("fldLotServiceKill")) Then
                    If dsKill.Tables(0).Rows(0).Item("fldLotServiceKill") = True Then
                        CheckCarcassServiceKill = True
                    End If
                Else
                    CheckCarcassServiceKill = False
                End If
            End If

        Catch ex As Exception
            LogException(ex, "CheckCarcassServiceKill")
        End Try
    End Function

    'LOADS ACTIVE APPLICATIONS
    Public Function GetActiveProcesses() As DataTable
        Try
            Dim dt As DataTable
            Dim dtcCaption As DataColumn
            Dim dtcClass As DataColumn
            Dim dtcHandle As DataColumn

            ' The table has three string columns, WindowCaption, ClassName and WindowHandle; the
            ' rows are added by FillActiveProcessDataTable, one per window the enumeration
            ' reports. If an exception is caught the function ends without a Return and yields
            ' Nothing.
            dt = New DataTable("Processes")

            dtcCaption = New DataColumn("WindowCaption")
            dtcCaption.DataType = System.Type.GetType("System.String")
            dt.Columns.Add(dtcCaption)

            dtcClass = New DataColumn("ClassName")
            dtcClass.DataType = System.Type.GetType("System.String")
            dt.Columns.Add(dtcClass)

            dtcHandle = New DataColumn("WindowHandle")
            dtcHandle.DataType = System.Type.GetType("System.String")
            dt.Columns.Add(dtcHandle)

            'Fill the DataTable
            dtActiveProcesses = dt
            ' The callback reads dtActiveProcesses, so the assignment above must come before this
            ' call.
            Win32API.EnumWindows(AddressOf FillActiveProcessDataTable, 0)

            'Return the DataTable to the calling method
            Return dt

        Catch ex As Exception
            LogException(ex, "GetActiveProcesses")
        End Try
    End Function

    ''' <summary>
    ''' Called once per window by the enumeration; returning True asks it to continue. When an
    ''' exception is caught the function falls through to its Boolean default, False.
    ''' </summary>
    Private Function FillActiveProcessDataTable(ByVal hWnd As Integer, lParam As Integer) As Boolean
        Try
            Dim dtr As DataRow
            ' Both buffers are sized to match the 255 passed as the maximum length in the calls
            ' below.
            Dim strWindowText As StringBuilder = New StringBuilder(255)
            Dim strClassName As StringBuilder = New StringBuilder(255)
            Dim dt As DataTable = dtActiveProcesses

            Win32API.GetWindowText(hWnd, strWindowText, 255)
            Win32API.GetClassName(hWnd, strClassName, 255)

            dtr = dt.NewRow

            dtr.Item("WindowCaption") = strWindowText.ToString
            dtr.Item("ClassName") = strClassName.ToString
            ' The handle is stored as decimal text, for example 1312 becomes "1312".
            dtr.Item("WindowHandle") = hWnd.ToString

            dt.Rows.Add(dtr)

            Return True

        Catch ex As Exception
            LogException(ex, "FillActiveProcessDataTable")
        End Try
    End Function


    'PCS CONFIG FUNCTIONS
    Public Function GetConfigKeyValue(ByVal strKey As String) As String
        Try
            Dim strSQL As String
            Dim dsKey As New DataSet
            ' Returns "" when the key has no row, when its value is null, or when the lookup
            ' fails; only the first matching row is read.
            GetConfigKeyValue = ""
            strSQL = "SELECT * FROM [CONFIG] WHERE (fldConfigKey = '" & Replace(strKey, "'", "''") & "')"
            dsKey = ReturnSQLDatabaseTableDataset(strSQL)
            If dsKey.Tables(0).Rows.Count > 0 Then
                If Not IsDBNull(dsKey.Tables(0).Rows(0).Item("fldConfigValue")) Then
                    GetConfigKeyValue = dsKey.Tables(0).Rows(0).Item("fldConfigValue")
                Else
                    GetConfigKeyValue = ""
                End If
            End If

        Catch ex As Exception
            LogException(ex, "GetConfigKeyValue")
        End Try
    End Function

    Public Sub SetConfigKeyValue(ByVal strKey As String, ByVal strValue As String)
        Try
            Dim strSQL As String
            Dim dsKey As New DataSet

            Dim strConnection As String = My.Settings.ConnectionString
            ' The choice between UPDATE and INSERT depends on whether the key has a row, whatever
            ' its value; if that lookup fails, neither runs.
            If SqlHelper.ExecuteScalar(strConnection, CommandType.Text, "SELECT COUNT(*) FROM [CONFIG] WHERE (fldConfigKey = @Key)", New SqlParameter("@Key", strKey)) > 0 Then
                ' Every row with this key receives the new value.
                SqlHelper.ExecuteNonQuery(strConnection, CommandType.Text, "UPDATE  [CONFIG] SET fldConfigValue = '" & Replace(strValue, "'", "''") & "' WHERE (fldConfigKey = '" & Replace(strKey, "'", "''") & "')")
            Else
                SqlHelper.ExecuteNonQuery(strConnection, CommandType.Text, "INSERT INTO  [CONFIG] (fldConfigKey,fldConfigValue) VALUES ('" & Replace(strKey, "'", "''") & "','" & Replace(strValue, "'", "''") & "')")
            End If
        Catch ex As Exception
            LogException(ex, "SetConfigKeyValue")
        End Try
    End Sub


    Public Function ProcessGoodsDespatchedDateRange(ByVal dteStartDate As DateTime, ByVal dteEndDate As DateTime)
        Dim dsGoodsDespatched As DataSet
        Try
            Dim lngCount As Integer
            Dim strSQL As String

            lngCount = 0


            ' Takes unprocessed headers from the start of the first day to 23:59:59 on the last,
            ' ignoring the time parts of both arguments; passing the same day twice covers that
            ' whole day, but a time later within the final second falls outside the range.
            strSQL = "SELECT dbo.[GoodsDespatched].* FROM dbo.[GoodsDespatched] WHERE ((fldGoodsDespatchedProcessed = 0) AND (fldGoodsDespatchedDate BETWEEN CONVERT(DATETIME, '" & Format(dteStartDate, "yyyy-MM-dd 00:00:00") & "', 102) AND CONVERT(DATETIME, '" & Format(dteEndDate, "yyyy-MM-dd 23:59:59") & "', 102)))"
            dsGoodsDespatched = ReturnSQLDatabaseTableDataset(strSQL)
            ' This call with -1 runs once before the loop, whether or not any header matched.
            Call ProcessGoodsDespatchedID(-1)
            If dsGoodsDespatched.Tables(0).Rows.Count > 0 Then
                While lngCount < dsGoodsDespatched.Tables(0).Rows.Count
                    ' Each header is processed on its own; one that fails is logged inside
                    ' ProcessGoodsDespatchedID and the loop moves on to the next.
                    Call ProcessGoodsDespatchedID(dsGoodsDespatched.Tables(0).Rows(lngCount).Item("fldGoodsDespatchedID"))
                    lngCount = lngCount + 1
                End While
            End If

        Catch ex As Exception
            LogException(ex, "ProcessGoodsDespatchedDateRange")
            LogException(ex, "ProcessGoodsDespatchedDateRange")
        Finally
            dsGoodsDespatched.Dispose()
        End Try
    End Function

    Public Function ProcessGoodsDespatchedID(ByVal lngGoodsDespatchedID As Long)
        Dim lngCount As Integer
        Dim strSQL As String
        Dim dsUpdate As New DataSet
        Dim strConnection As String = My.Settings.ConnectionString
        Try

            'Check Application Config Key
            strSQL = "SELECT fldConfigKey AS [Key], fldConfigValue AS Value FROM dbo.CONFIG"

            ' Every CONFIG key and value is reloaded into htAppConfig on each call, so a change to
            ' DefaultUpdateLevelExportOnly takes effect on the next header.
            htAppConfig = ConvertDataTableToHashTable(SqlHelper.ExecuteDataset(strConnection, CommandType.Text, strSQL).Tables(0))

            ' Stock levels are reduced unless the setting is TRUE in any letter case; a missing
            ' key does not equal "TRUE", so levels are then reduced.
            If UCase(htAppConfig.Item("DefaultUpdateLevelExportOnly")) <> "TRUE" Then
                lngCount = 0

                strSQL = "SELECT dbo.[GoodsDespatchedDetails].* FROM dbo.[GoodsDespatchedDetails] WHERE (fldGoodsDespatchedID = " & lngGoodsDespatchedID & ")"
                dsUpdate = ReturnSQLDatabaseTableDataset(strSQL)
                If dsUpdate.Tables(0).Rows.Count > 0 Then
                    While lngCount < dsUpdate.Tables(0).Rows.Count
                        ' Lines with zero or negative weight are skipped, so their quantity is not
                        ' subtracted either.
                        If dsUpdate.Tables(0).Rows(lngCount).Item("fldGoodsDespatchedWeight") > 0 Then
                            ' Weight and quantity are negated, so a line of 12.5 kg and 3 units
                            ' calls UpdateProductLevelCount(code, -12.5, -3).
                            Call UpdateProductLevelCount(dsUpdate.Tables(0).Rows(lngCount).Item("fldProductCode"), dsUpdate.Tables(0).Rows(lngCount).Item("fldGoodsDespatchedWeight") * -1, dsUpdate.Tables(0).Rows(lngCount).Item("fldGoodsDespatchedQty") * -1)
                        End If
                        lngCount = lngCount + 1
                    End While
                End If
            End If

            ' The header is flagged whether or not levels were changed; this flag is what keeps
            ' the date-range query from selecting it again. An error before this point leaves
            ' earlier product updates in place and the header unflagged.
            strSQL = "UPDATE GoodsDespatched SET fldGoodsDespatchedProcessed = 1 WHERE (fldGoodsDespatchedID = " & lngGoodsDespatchedID & ")"
            SqlHelper.ExecuteNonQuery(strConnection, CommandType.Text, strSQL)


        Catch ex As Exception
            LogException(ex, "ProcessGoodsDespatchedID")
            LogException(ex, "ProcessGoodsDespatchedID")
        Finally
            dsUpdate.Dispose()
        End Try
    End Function

    Public Function ProcessGoodsReceivedDateRange(ByVal dteStartDate As DateTime, ByVal dteEndDate As DateTime)
        Dim dsGoodsReceived As DataSet
        Try
            Dim lngCount As Integer
            Dim strSQL As String

            lngCount = 0


            ' Same inclusive day range and unprocessed filter as the despatch version, but with no
            ' preliminary call and no configuration check.
            strSQL = "SELECT dbo.[GoodsReceived].* FROM dbo.[GoodsReceived] WHERE ((fldGoodsReceivedProcessed = 0) AND (fldGoodsReceivedDate BETWEEN CONVERT(DATETIME, '" & Format(dteStartDate, "yyyy-MM-dd 00:00:00") & "', 102) AND CONVERT(DATETIME, '" & Format(dteEndDate, "yyyy-MM-dd 23:59:59") & "', 102)))"
            dsGoodsReceived = ReturnSQLDatabaseTableDataset(strSQL)
            If dsGoodsReceived.Tables(0).Rows.Count > 0 Then
                While lngCount < dsGoodsReceived.Tables(0).Rows.Count
                    Call ProcessGoodsReceivedID(dsGoodsReceived.Tables(0).Rows(lngCount).Item("fldGoodsReceivedID"))
                    lngCount = lngCount + 1
                End While
            End If

        Catch ex As Exception
            LogException(ex, "ProcessGoodsReceivedDateRange")
            LogException(ex, "ProcessGoodsReceivedDateRange")
        Finally
            dsGoodsReceived.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Adds every detail line's weight and quantity to the product levels without negating or
    ''' filtering, then flags the header, so a line of 20 kg and 4 units raises that product by 20
    ''' and 4.
    ''' </summary>
    Public Function ProcessGoodsReceivedID(ByVal lngGoodsReceivedID As Long)
        Dim lngCount As Integer
        Dim strSQL As String
        Dim dsUpdate As DataSet
        Dim strConnection As String = My.Settings.ConnectionString
        Try

            lngCount = 0

            strSQL = "SELECT dbo.[GoodsReceivedDetails].* FROM dbo.[GoodsReceivedDetails] WHERE (fldGoodsReceivedID = " & lngGoodsReceivedID & ")"
            dsUpdate = ReturnSQLDatabaseTableDataset(strSQL)
            If dsUpdate.Tables(0).Rows.Count > 0 Then
                While lngCount < dsUpdate.Tables(0).Rows.Count
                    Call UpdateProductLevelCount(dsUpdate.Tables(0).Rows(lngCount).Item("fldProductCode"), dsUpdate.Tables(0).Rows(lngCount).Item("fldGoodsReceivedWeight"), dsUpdate.Tables(0).Rows(lngCount).Item("fldGoodsReceivedQty"))
                    lngCount = lngCount + 1
                End While
            End If

            strSQL = "UPDATE GoodsReceived SET fldGoodsReceivedProcessed = 1 WHERE (fldGoodsReceivedID = " & lngGoodsReceivedID & ")"
            SqlHelper.ExecuteNonQuery(strConnection, CommandType.Text, strSQL)

        Catch ex As Exception
            LogException(ex, "ProcessGoodsReceivedID")
            LogException(ex, "ProcessGoodsReceivedID")
        Finally
            dsUpdate.Dispose()
        End Try
    End Function

    Public Function ProcessSubOperationDateRange(ByVal dteStartDate As DateTime, ByVal dteEndDate As DateTime)
        Dim dsSubOperation As DataSet

        Dim strConnection As String = My.Settings.ConnectionString
        Try
            Dim lngCount As Integer
            Dim strSQL As String

            lngCount = 0

            ' Selects unprocessed sub-operations in the inclusive day range and processes each by
            ' ID.
            strSQL = "SELECT dbo.[SubOperation].* FROM dbo.[SubOperation] WHERE ((fldSubOperationProcessed = 0) AND (fldSubOperationDate BETWEEN CONVERT(DATETIME, '" & Format(dteStartDate, "yyyy-MM-dd 00:00:00") & "', 102) AND CONVERT(DATETIME, '" & Format(dteEndDate, "yyyy-MM-dd 23:59:59") & "', 102)))"
            dsSubOperation = ReturnSQLDatabaseTableDataset(strSQL)
            If dsSubOperation.Tables(0).Rows.Count > 0 Then
                While lngCount < dsSubOperation.Tables(0).Rows.Count
                    Call ProcessSubOperationID(dsSubOperation.Tables(0).Rows(lngCount).Item("fldSubOperationID"))
                    lngCount = lngCount + 1
                End While
            End If


        Catch ex As Exception
            LogException(ex, "ProcessSubOperationDateRange")
            LogException(ex, "ProcessSubOperationDateRange")
        Finally
            dsSubOperation.Dispose()
        End Try
    End Function

    Public Function ProcessSubOperationID(ByVal lngSubOperationID As Long)
        Dim lngCount As Integer
        Dim strSQL As String
        Dim dsUpdate As DataSet

        Dim strConnection As String = My.Settings.ConnectionString
        Try

            lngCount = 0


            ' Reads the SubOperation row itself rather than a detail table, so the loop normally
            ' runs once for the single row with this ID.
            strSQL = "SELECT dbo.[SubOperation].* FROM dbo.[SubOperation] WHERE (fldSubOperationID = " & lngSubOperationID & ")"
            dsUpdate = ReturnSQLDatabaseTableDataset(strSQL)
            If dsUpdate.Tables(0).Rows.Count > 0 Then
                While lngCount < dsUpdate.Tables(0).Rows.Count
                    ' The product code is found by rereading the same row and mapping its EAN
                    ' through PRODUCT; weight and count are negated, so stock goes down.
                    Call UpdateProductLevelCount(GetSubOperationsProductCode(dsUpdate.Tables(0).Rows(lngCount).Item("fldSubOperationID")), dsUpdate.Tables(0).Rows(lngCount).Item("fldSubOperationWeight") * -1, dsUpdate.Tables(0).Rows(lngCount).Item("fldSubOperationCount") * -1)
                    lngCount = lngCount + 1
                End While
            End If

            strSQL = "UPDATE SubOperation SET fldSubOperationProcessed = 1 WHERE (fldSubOperationID = " & lngSubOperationID & ")"
            SqlHelper.ExecuteNonQuery(strConnection, CommandType.Text, strSQL)

        Catch ex As Exception
            LogException(ex, "ProcessSubOperationID")
            LogException(ex, "ProcessSubOperationID")
        Finally
            dsUpdate.Dispose()
        End Try
    End Function


    Public Function UpdateProductLevelCount(ByVal strProductCode As String, ByVal sngWeight As Single, ByVal sngCount As Single)
        Try
            Dim strSQL As String
            Dim strConnection As String = My.Settings.ConnectionString
            ' Adds the deltas to the stored levels in one statement, so a level weight of 100 with
            ' -12.5 becomes 87.5. A code with no PRODUCT row changes nothing and raises no error.
            strSQL = "UPDATE PRODUCT SET fldProductLevelWeight = fldProductLevelWeight + " & sngWeight & ", fldProductLevel = fldProductLevel + " & sngCount & " WHERE (fldProductCode = '" & Replace(strProductCode, "'", "''") & "')"
            SqlHelper.ExecuteNonQuery(strConnection, CommandType.Text, strSQL)
        Catch ex As Exception
            LogException(ex, "UpdateProductLevelCount")
            LogException(ex, "UpdateProductLevelCount")
        End Try
    End Function

    Public Function GetTransactionProductCode(ByVal lngTransactionID As Long) As String
        Dim strSQL As String
        Dim dsTransaction As DataSet
        Try
            ' The result is never assigned when no row matches, so the caller then gets Nothing
            ' rather than "".
            strSQL = "SELECT dbo.[TRANSACTION].* FROM dbo.[TRANSACTION] WHERE (fldTransactionID = " & lngTransactionID & ")"
            dsTransaction = ReturnSQLDatabaseTableDataset(strSQL)

            If dsTransaction.Tables(0).Rows.Count > 0 Then
                GetTransactionProductCode = dsTransaction.Tables(0).Rows(0).Item("fldProductCode")
            End If
        Catch ex As Exception
            LogException(ex, "GetTransactionProductCode")
            LogException(ex, "GetTransactionProductCode")
        Finally
            dsTransaction.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the sub-operation does not exist, and "" when it exists but its EAN
    ''' matches no product.
    ''' </summary>
    Public Function GetSubOperationsProductCode(ByVal lngSubOperationID As Long) As String
        Dim strSQL As String
        Dim dsSubOperation As DataSet
        Try
            strSQL = "SELECT dbo.[SubOperation].* FROM dbo.[SubOperation] WHERE (fldSubOperationID = " & lngSubOperationID & ")"
            dsSubOperation = ReturnSQLDatabaseTableDataset(strSQL)

            If dsSubOperation.Tables(0).Rows.Count > 0 Then
                GetSubOperationsProductCode = GetProductCodeByEAN(dsSubOperation.Tables(0).Rows(0).Item("fldSubOperationProductEAN"))
            End If
        Catch ex As Exception
            LogException(ex, "GetSubOperationsProductCode")
            LogException(ex, "GetSubOperationsProductCode")
        Finally
            dsSubOperation.Dispose()
        End Try
    End Function

    Public Function GetProductCodeByEAN(ByVal lngEAN As Long) As String
        Dim strSQL As String
        Dim dsProduct As DataSet
        Try
            GetProductCodeByEAN = ""
            ' Being a Long, the EAN is written into the SQL as a bare number, without quotes or
            ' leading zeros.
            strSQL = "SELECT dbo.[PRODUCT].* FROM dbo.[PRODUCT] WHERE (fldProductEANBarcode = " & lngEAN & ")"
            dsProduct = ReturnSQLDatabaseTableDataset(strSQL)
            If dsProduct.Tables(0).Rows.Count > 0 Then
                GetProductCodeByEAN = dsProduct.Tables(0).Rows(0).Item("fldProductCode")
            End If
        Catch ex As Exception
            LogException(ex, "GetProductCodeByEAN")
            LogException(ex, "GetProductCodeByEAN")
        Finally
            dsProduct.Dispose()
        End Try
    End Function

    Public Function GetProductIDByEANCodeFromSMS(ByVal lngEAN As Long) As Long
        Dim strSQL As String
        Dim dsProduct As DataSet
        ' The default is set before the Try, so it is also the result when the query fails; these
        ' SMS lookups use ReturnSQLDatabaseTableDatasetSMS and column names without the fld
        ' prefix.
        GetProductIDByEANCodeFromSMS = 0
        Try
            strSQL = "SELECT dbo.[PRODUCT].* FROM dbo.[PRODUCT] WHERE (ProductEANBarcode = " & lngEAN & ")"
            dsProduct = ReturnSQLDatabaseTableDatasetSMS(strSQL)
            If dsProduct.Tables(0).Rows.Count > 0 Then
                GetProductIDByEANCodeFromSMS = dsProduct.Tables(0).Rows(0).Item("ProductID")
            End If
        Catch ex As Exception
            LogException(ex, "GetProductIDByEANCodeFromSMS")
            LogException(ex, "GetProductIDByEANCodeFromSMS")
        Finally
            dsProduct.Dispose()
        End Try
    End Function

    Public Function GetProductTypeByEANCodeFromSMS(ByVal lngEAN As Long) As String
        Dim strSQL As String
        Dim dsProduct As DataSet
        GetProductTypeByEANCodeFromSMS = ""
        Try
            strSQL = "SELECT dbo.[PRODUCT].* FROM dbo.[PRODUCT] WHERE (ProductEANBarcode = " & lngEAN & ")"
            dsProduct = ReturnSQLDatabaseTableDatasetSMS(strSQL)
            If dsProduct.Tables(0).Rows.Count > 0 Then
                GetProductTypeByEANCodeFromSMS = dsProduct.Tables(0).Rows(0).Item("ProductTypeOrder")
            End If
        Catch ex As Exception
            LogException(ex, "GetProductTypeByEANCodeFromSMS")
            LogException(ex, "GetProductTypeByEANCodeFromSMS")
        Finally
            dsProduct.Dispose()
        End Try
    End Function

    Public Function GetProductWBByEANCodeFromSMS(ByVal lngEAN As Long) As Boolean
        Dim strSQL As String
        Dim dsProduct As DataSet
        ' Defaults to True, so an unknown EAN or a failed lookup is treated as weight based.
        GetProductWBByEANCodeFromSMS = True
        Try
            strSQL = "SELECT dbo.[PRODUCT].* FROM dbo.[PRODUCT] WHERE (ProductEANBarcode = " & lngEAN & ")"
            dsProduct = ReturnSQLDatabaseTableDatasetSMS(strSQL)
            If dsProduct.Tables(0).Rows.Count > 0 Then
                ' CBool turns the stored value into True or False, for example 0 becomes False.
                GetProductWBByEANCodeFromSMS = CBool(dsProduct.Tables(0).Rows(0).Item("ProductWeightBased"))
            End If
        Catch ex As Exception
            LogException(ex, "GetProductWBByEANCodeFromSMS")
            LogException(ex, "GetProductWBByEANCodeFromSMS")
        Finally
            dsProduct.Dispose()
        End Try
    End Function

    Public Function UpdatePCSLog(ByVal intOperator As Integer, ByVal intType As Integer, ByVal strDescription As String) As Boolean
        Try
            Dim strSQLStatement As String

            Dim strConnection As String = My.Settings.ConnectionString
            ' The timestamp comes from the database server through GETDATE(), not from this
            ' machine.
            strSQLStatement = "INSERT INTO LOG (fldLogDescription, fldLogTypeID ,fldOperatorCode,fldLogDateTime) VALUES ('" & Replace(strDescription, "'", "''") & "', " & intType & " ," & intOperator & ",GETDATE())"
            SqlHelper.ExecuteNonQuery(strConnection, CommandType.Text, strSQLStatement)

        Catch ex As Exception
            LogException(ex, "UpdatePCSLog")
            ' The Boolean result is never assigned, so callers get False whether or not the insert
            ' succeeded.
            LogException(ex, "UpdatePCSLog")
        End Try
    End Function

    Public Sub RemoveCartonFromBatch(ByVal lngTransactionID As Long)
        Try
            Dim strSQL As String
            Dim strConnection As String = My.Settings.ConnectionString
            ' Only fldBatchID of this one transaction is set to 0; the row itself is kept.
            strSQL = "UPDATE [TRANSACTION] SET fldBatchID = 0 WHERE fldTransactionID = " & lngTransactionID
            SqlHelper.ExecuteNonQuery(strConnection, CommandType.Text, strSQL)
        Catch ex As Exception
            LogException(ex, "RemoveCartonFromBatch")
            LogException(ex, "RemoveCartonFromBatch")
        End Try
    End Sub

    ''' <summary>
    ''' Appends a title, message, stack trace, local time and a separator line to a fixed file,
    ''' which FileMode.Append creates if it is absent. Unlike the other methods it has no Try, so
    ''' any file error reaches the caller.
    ''' </summary>
    Public Sub WriteToErrorLog(ByVal msg As String, ByVal stkTrace As String, ByVal title As String)

        Dim path As String = "C:\PlantControlSystemWebServiceErrorLog.txt"

        Dim fs As FileStream = New FileStream(path, FileMode.Append, FileAccess.Write)
        Dim sw As StreamWriter = New StreamWriter(fs)

        sw.Write("Title: " & title + ControlChars.CrLf)
        sw.Write("Message: " & msg + ControlChars.CrLf)
        sw.Write("StackTrace: " & stkTrace + ControlChars.CrLf)
        sw.Write("Date/Time: " & DateTime.Now.ToString() + ControlChars.CrLf)
        sw.Write("================================================" + ControlChars.CrLf)

        ' Closing the writer flushes the buffered text and closes the stream beneath it, so the
        ' later fs.Close has nothing left to release.
        sw.Close()
        fs.Close()

    End Sub

End Module
