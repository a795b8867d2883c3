' Shared data-access methods for the MSACalc table: deleting rows that match optional equality
' filters, inserting one row under a new Guid key, and fetching an empty-shaped result set. The
' Delete and Insert overloads that take a SqlConnection run on the caller's connection, which must
' already be open. The parameterless Delete opens its own connection from
' My.Settings.ConnectionString and disposes it when done. Any failure other than
' ThreadAbortException is rethrown as an ApplicationException with the original as the inner
' exception; GetDataSetInsert has no such wrapping.
Imports System.Data.SqlClient

Public Class clsPCSMSACalc

#Region " Public Methods "

    ''' <summary>
    ''' Builds one equality test per parameter, joins the tests with AND, and runs the DELETE on the
    ''' caller's connection, so it joins whatever state that connection is in.
    ''' </summary>
    Friend Shared Sub Delete(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter)

        Dim strSqlCommand As String

        Dim lstStr As New List(Of String)

        Try

            ' If no parameters are passed, no WHERE clause is added and the statement removes
            ' every row in MSACalc.
            strSqlCommand = "DELETE FROM [MSACalc]"

            For Each oParam As SqlParameter In aspParams

                ' The column name is taken from the parameter name, so a name without the leading
                ' @ is rejected before any SQL is built.
                If Not oParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & oParam.ParameterName)
                End If

                ' Trim removes @ from both ends, so "@fldKillNumber" yields "[fldKillNumber] =
                ' @fldKillNumber". The text after @ must therefore be an actual MSACalc column
                ' name.
                lstStr.Add("[" & oParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & oParam.ParameterName)

            Next

            If lstStr.Count > 0 Then
                ' With two parameters, for example @fldKillNumber and @MSACalcIndex, this produces
                ' "DELETE FROM [MSACalc] WHERE [fldKillNumber] = @fldKillNumber AND [MSACalcIndex]
                ' = @MSACalcIndex".
                strSqlCommand += " WHERE " & Join(lstStr.ToArray, " AND ")
            End If

            'Create the command object and set its properties.
            Using cmdDelete As New SqlClient.SqlCommand(strSqlCommand, scConnection)

                'Add parameters
                cmdDelete.CommandTimeout = 30
                ' The caller's SqlParameter objects are attached to this command. ADO.NET lets a
                ' parameter belong to only one collection at a time, so callers should pass fresh
                ' parameter objects on each call rather than reuse them.
                cmdDelete.Parameters.AddRange(aspParams)

                cmdDelete.ExecuteNonQuery()

            End Using

        Catch exp As Threading.ThreadAbortException
            ' A thread abort is rethrown untouched, so callers see the abort itself rather than a
            ' wrapped ApplicationException.
            Throw
        Catch exp As Exception

            'Some other error occurred while deleting the record. Throw an
            'error back to the calling procedure.
            Throw New ApplicationException("clsPCSMSACalc.Delete: Error deleting data from table ""MSACalc"": " & exp.Message, exp)

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Same filter logic as the overload above, but it runs on a connection it opens itself. The
    ''' Using block closes that connection even when the delete throws.
    ''' </summary>
    Friend Shared Sub Delete(ByVal ParamArray aspParams() As SqlParameter)

        Dim strSqlCommand As String

        Dim lstStr As New List(Of String)

        Try

            strSqlCommand = "DELETE FROM [MSACalc]"

            ' The connection is opened before the parameter names are checked, so a bad name still
            ' causes one open followed by a dispose.
            Using scoSqlConnection As New SqlClient.SqlConnection(My.Settings.ConnectionString)

                'Open the connection
                scoSqlConnection.Open()

                For Each oParam As SqlParameter In aspParams

                    If Not oParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & oParam.ParameterName)
                    End If

                    lstStr.Add("[" & oParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & oParam.ParameterName)

                Next

                If lstStr.Count > 0 Then
                    strSqlCommand += " WHERE " & Join(lstStr.ToArray, " AND ")
                End If

                'Create the command object and set its properties.
                Using cmdDelete As New SqlClient.SqlCommand(strSqlCommand, scoSqlConnection)

                    'Add parameters
                    cmdDelete.CommandTimeout = 30
                    cmdDelete.Parameters.AddRange(aspParams)

                    cmdDelete.ExecuteNonQuery()

                End Using

                'Close the connection
                scoSqlConnection.Close()

            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception

            'Some other error occurred while deleting the record. Throw an
            'error back to the calling procedure.
            Throw New ApplicationException("clsPCSMSACalc.Delete: Error deleting data from table ""MSACalc"": " & exp.Message, exp)

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Inserts one row on the caller's open connection and returns the key it generated, so the
    ''' caller can refer to the new row without querying for it again. Any argument that is Nothing
    ''' is stored as NULL.
    ''' </summary>
    Friend Shared Function Insert(ByVal scConnection As SqlConnection, _
                 ByVal intMSACalcIndex As System.Nullable(Of Int32), _
                 ByVal intMSACalcGradeMethod As System.Nullable(Of Int32), _
                 ByVal decfldKillNumber As System.Nullable(Of Decimal), _
                 ByVal strMSACalcCutCook As String, _
                 ByVal decMSACalc0DayStar As System.Nullable(Of Decimal), _
                 ByVal decMSACalcMaxDayStar As System.Nullable(Of Decimal), _
                 ByVal intMSACalcCrossOverDay As System.Nullable(Of Int32), _
                 ByVal decMSACalcResult As System.Nullable(Of Decimal), _
                 ByVal dtMSACalcDate As System.Nullable(Of Date), _
                 ByVal strMSACalcMachine As String, _
                 ByVal strMSACalcPCSVersion As String, _
                 ByVal intMSACalcOperartor As System.Nullable(Of Int32)) _
                 As Guid

        Try

            'Define the INSERT SQL statement to be executed.
            Dim strInsertCmd As String = "INSERT INTO [MSACalc]" & _
                " ([MSACalcID], [MSACalcIndex], [MSACalcGradeMethod], [fldKillNumber], [MSACalcCutCook], [MSACalc0DayStar], [MSACalcMaxDayStar], [MSACalcCrossOverDay], [MSACalcResult], [MSACalcDate], [MSACalcMachine], [MSACalcPCSVersion], [MSACalcOperartor])" & _
                " VALUES (@MSACalcID, @MSACalcIndex, @MSACalcGradeMethod, @fldKillNumber, @MSACalcCutCook, @MSACalc0DayStar, @MSACalcMaxDayStar, @MSACalcCrossOverDay, @MSACalcResult, @MSACalcDate, @MSACalcMachine, @MSACalcPCSVersion, @MSACalcOperartor)"

            'Generate the next primary key value
            Dim guidKey As Guid = Guid.NewGuid

            'Create the command object and set its properties
            Using cmdInsert As New SqlClient.SqlCommand(strInsertCmd, scConnection)

                cmdInsert.CommandTimeout = 30
                ' The key is created in the client with Guid.NewGuid rather than by the database,
                ' which is why it is known before the INSERT runs and can be returned.
                cmdInsert.Parameters.Add("@MSACalcID", SqlDbType.UniqueIdentifier).Value = guidKey

                ' A Nullable with no value compares as Nothing. In that case DBNull.Value is
                ' stored, because a SqlParameter whose Value is Nothing is treated as not supplied
                ' and the text command would then fail.
                If intMSACalcIndex Is Nothing Then
                    cmdInsert.Parameters.Add("@MSACalcIndex", SqlDbType.Int).Value = System.DBNull.Value
                Else
                    cmdInsert.Parameters.Add("@MSACalcIndex", SqlDbType.Int).Value = intMSACalcIndex
                End If
                If intMSACalcGradeMethod Is Nothing Then
                    cmdInsert.Parameters.Add("@MSACalcGradeMethod", SqlDbType.Int).Value = System.DBNull.Value
                Else
                    cmdInsert.Parameters.Add("@MSACalcGradeMethod", SqlDbType.Int).Value = intMSACalcGradeMethod
                End If
                If decfldKillNumber Is Nothing Then
                    cmdInsert.Parameters.Add("@fldKillNumber", SqlDbType.Decimal).Value = System.DBNull.Value
                Else
                    cmdInsert.Parameters.Add("@fldKillNumber", SqlDbType.Decimal).Value = decfldKillNumber
                End If
                ' Only a Nothing string becomes NULL; an empty string is stored as an empty value.
                If strMSACalcCutCook Is Nothing Then
                    cmdInsert.Parameters.Add("@MSACalcCutCook", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    cmdInsert.Parameters.Add("@MSACalcCutCook", SqlDbType.NVarChar).Value = strMSACalcCutCook
                End If
                If decMSACalc0DayStar Is Nothing Then
                    cmdInsert.Parameters.Add("@MSACalc0DayStar", SqlDbType.Decimal).Value = System.DBNull.Value
                Else
                    cmdInsert.Parameters.Add("@MSACalc0DayStar", SqlDbType.Decimal).Value = decMSACalc0DayStar
                End If
                If decMSACalcMaxDayStar Is Nothing Then
                    cmdInsert.Parameters.Add("@MSACalcMaxDayStar", SqlDbType.Decimal).Value = System.DBNull.Value
                Else
                    cmdInsert.Parameters.Add("@MSACalcMaxDayStar", SqlDbType.Decimal).Value = decMSACalcMaxDayStar
                End If
                If intMSACalcCrossOverDay Is Nothing Then
                    cmdInsert.Parameters.Add("@MSACalcCrossOverDay", SqlDbType.Int).Value = System.DBNull.Value
                Else
                    cmdInsert.Parameters.Add("@MSACalcCrossOverDay", SqlDbType.Int).Value = intMSACalcCrossOverDay
                End If
                If decMSACalcResult Is Nothing Then
                    cmdInsert.Parameters.Add("@MSACalcResult", SqlDbType.Decimal).Value = System.DBNull.Value
                Else
                    cmdInsert.Parameters.Add("@MSACalcResult", SqlDbType.Decimal).Value = decMSACalcResult
                End If
                If dtMSACalcDate Is Nothing Then
                    cmdInsert.Parameters.Add("@MSACalcDate", SqlDbType.DateTime).Value = System.DBNull.Value
                Else
                    cmdInsert.Parameters.Add("@MSACalcDate", SqlDbType.DateTime).Value = dtMSACalcDate
                End If
                If strMSACalcMachine Is Nothing Then
                    cmdInsert.Parameters.Add("@MSACalcMachine", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    cmdInsert.Parameters.Add("@MSACalcMachine", SqlDbType.NVarChar).Value = strMSACalcMachine
                End If
                If strMSACalcPCSVersion Is Nothing Then
                    cmdInsert.Parameters.Add("@MSACalcPCSVersion", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    cmdInsert.Parameters.Add("@MSACalcPCSVersion", SqlDbType.NVarChar).Value = strMSACalcPCSVersion
                End If
                If intMSACalcOperartor Is Nothing Then
                    cmdInsert.Parameters.Add("@MSACalcOperartor", SqlDbType.Int).Value = System.DBNull.Value
                Else
                    cmdInsert.Parameters.Add("@MSACalcOperartor", SqlDbType.Int).Value = intMSACalcOperartor
                End If

                'Insert record
                cmdInsert.ExecuteNonQuery()

            End Using

            'Return primary key to the calling procedure
            Return guidKey

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception

            'Some other error occurred while inserting the record. Throw an
            'error back to the calling procedure.
            Throw New ApplicationException("clsPCSMSACalc.Insert: Error inserting record to table ""MSACalc"": " & exp.Message, exp)

        Finally

        End Try

    End Function 'Insert closing

    ''' <summary>
    ''' Returns at most one row, limited by TOP(1), whose kill number is -1. Unless such a row
    ''' exists, the table comes back with its columns but no rows, ready for callers to add new rows
    ''' to. The DataAdapter opens and closes the connection itself if it is closed. Errors are not
    ''' wrapped here, so a SqlException reaches the caller directly.
    ''' </summary>
    Friend Shared Function GetDataSetInsert(ByVal SqlConnection As SqlClient.SqlConnection) As DataSet

        ' build select commandText
        Dim SelectCmdText As String = "SELECT TOP(1) MSACalcID, MSACalcIndex, MSACalcGradeMethod, fldKillNumber, MSACalcCutCook, MSACalc0DayStar, MSACalcMaxDayStar, MSACalcCrossOverDay, MSACalcResult, MSACalcDate, MSACalcMachine, MSACalcPCSVersion, MSACalcOperartor FROM MSACalc WHERE (fldKillNumber = -1)"

        ' create selectcommand
        Using SelectCmd As New SqlClient.SqlCommand(SelectCmdText, SqlConnection)

            ' create adapter and dataset
            Dim adap As New SqlClient.SqlDataAdapter(SelectCmd)
            Dim ds As New DataSet
            ' fill the dataset
            adap.Fill(ds, "MSACalc")
            ' return dataset
            Return ds

        End Using

    End Function 'GetDataSetInsert closing

#End Region 'Public Methods closing

End Class 'clsPCSMSACalc closing
