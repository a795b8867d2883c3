Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient

''' <summary>
''' Data access for the KILL table, keyed by fldKillNumber. Overloads that take a SqlConnection use
''' it as given; the others open and close their own from My.Settings.ConnectionString.
''' </summary>
Public Class clsPcsKill

#Region " Public Methods "

    ''' <summary>
    ''' Returns a DataSet with a table named "KILL" holding the rows that match lngfldKillNumber. No
    ''' match gives an empty table, not Nothing. Fill opens a closed connection and closes it again,
    ''' and leaves an open one open.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, _
         ByVal lngfldKillNumber As Long) _
         As DataSet

        Try

            'Set the SELECT statement for the data adapter to use when
            'retrieving the data
            Dim strSelectCmd As String = "SELECT [fldKillNumber], [fldKillNLISNo], [fldKillDate], [fldKillWeight], [fldKillFatScore], [fldOperatorCode], [fldKillNLISExported], [fldRFID], [fldGradeCode], [fldBruiseRight], [fldBruiseLeft], [fldBodyNo], [fldMSAOSS], [fldMSAFatDist], [fldMSAHumpHeight], [fldMSADNABarcode], [fldMSAMeatColour], [fldMSAPHU], [fldMSAAUSMB], [fldMSAMB], [fldKillTrim], [fldKillDentition], [fldKillNote], [fldPriceAdjust], [fldMuscleScore], [fldLotID], [fldKillRightSideWeight], [fldKillLeftSideWeight], [fldMSABoningGroup], " & _
                "[fldEarTag], [fldKillNLISUploadNo], [fldKillLeftCondemedReason], [fldKillLeftCondemed], [fldKillRightCondemedReason], [fldKillRightCondemed], [fldKillTailtag], [fldKillTareWeight], [fldKillDataModified], [fldMSAGradeCode], [fldMSARib], [fldMSARibFat], [fldMSAEMA], [fldMSAFatColour], [fldMSALoinTemp], [fldMSAGrader], [fldKillSex], [fldMSAChainNo], [fldMSAHidePullerDamage], [fldMSAFailMisc], [fldMSAButtShape], [fldMSAWeightClass], [fldMSAIndex], [fldMSAFatClass], [fldKillDamageNote], [fldKillDestinationID], [fldKillLiveWgt], [KillRFIDRight], [KillRFIDLeft]" & _
                " FROM [KILL]" & _
                " WHERE [fldKillNumber] = @fldKillNumber"

            'Create the command object and set its properties.
            Using cmdSelect As New SqlClient.SqlCommand(strSelectCmd, scConnection)

                cmdSelect.CommandTimeout = 30
                ' AddWithValue infers BigInt from the Long argument.
                cmdSelect.Parameters.AddWithValue("@fldKillNumber", lngfldKillNumber)

                'Instantiate the data adapter based on the SELECT data of the
                'command object and fill the dataset with the result
                Using adAdapter As New SqlDataAdapter(cmdSelect)

                    'Instantiate the dataset
                    GetDataSet = New DataSet()

                    'Fill the dataset
                    adAdapter.Fill(GetDataSet, "KILL")

                End Using
            End Using

        Catch exp As Threading.ThreadAbortException
            ' A thread abort is rethrown unchanged so it is not wrapped in ApplicationException;
            ' every other failure is wrapped.
            Throw
        Catch exp As Exception

            'Some other error occurred while retrieving the data. Throw an
            'error back to the calling procedure.
            Throw New ApplicationException("clsPCSKILL.GetDataSet: Error retrieving data from table ""KILL"": " & exp.Message, exp)

        Finally

        End Try

    End Function 'GetDataSet closing

    ''' <summary>
    ''' Update
    ''' </summary>
    ''' <param name="scConnection">SqlConnection</param>
    ''' <param name="lngfldKillNumber">Long</param>
    ''' <param name="aspParams">params SqlParameter()</param>
    ''' <remarks></remarks>
    Friend Shared Sub Update(ByVal scConnection As SqlConnection, _
                       ByVal lngfldKillNumber As Long, _
                       ByVal ParamArray aspParams As SqlParameter())

        ' Each parameter name is also the column it sets, so "@fldKillWeight" yields
        ' "[fldKillWeight] = @fldKillWeight". scConnection must already be open, since
        ' ExecuteNonQuery does not open it.
        Dim strSqlCommand As String

        Dim lstStr As New List(Of String)

        Try

            For Each oParam As SqlParameter In aspParams

                ' The leading "@" is required because the column name is taken by stripping it.
                If Not oParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & oParam.ParameterName)
                End If

                lstStr.Add("[" & oParam.ParameterName.TrimStart(New Char() {"@"c}) & "] = " & oParam.ParameterName)

            Next

            ' With no parameters the SET list is empty, so the statement is invalid and the call
            ' fails with ApplicationException.
            strSqlCommand = "UPDATE [KILL]" & _
                            " SET " & String.Join(", ", lstStr.ToArray) & _
                            " WHERE [fldKillNumber] = @fldKillNumber"

            'Create the command object and set its properties.
            Using cmdUpdate As New SqlClient.SqlCommand(strSqlCommand, scConnection)

                'Add parameters
                cmdUpdate.CommandTimeout = 30
                ' The key parameter is added here, so "@fldKillNumber" must not also appear in
                ' aspParams.
                cmdUpdate.Parameters.Add("@fldKillNumber", SqlDbType.BigInt).Value = lngfldKillNumber

                ' AddRange ties the caller's SqlParameter objects to this command's collection, so
                ' the same objects cannot be added to another command afterwards.
                cmdUpdate.Parameters.AddRange(aspParams)

                cmdUpdate.ExecuteNonQuery()

            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception

            'Some other error occurred while updating the record. Throw an
            'error back to the calling procedure.
            Throw New ApplicationException("clsPCSKILL.Update: Error updating record in table ""KILL"": " & exp.Message, exp)

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Update
    ''' </summary>
    ''' <param name="lngfldKillNumber">Long</param>
    ''' <param name="aspParams">params SqlParameter()</param>
    ''' <remarks></remarks>
    Friend Shared Sub Update(ByVal lngfldKillNumber As Long, _
                       ByVal ParamArray aspParams As SqlParameter())

        ' Same statement as the overload above, run on its own connection. That connection is
        ' opened only after the SQL has been built, so a bad parameter name fails without
        ' connecting.
        Dim strSqlCommand As String

        Dim lstStr As New List(Of String)

        Try

            For Each oParam As SqlParameter In aspParams

                If Not oParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & oParam.ParameterName)
                End If

                lstStr.Add("[" & oParam.ParameterName.TrimStart(New Char() {"@"c}) & "] = " & oParam.ParameterName)

            Next

            strSqlCommand = "UPDATE [KILL]" & _
                                 " SET " & String.Join(", ", lstStr.ToArray) & _
                                 " WHERE [fldKillNumber] = @fldKillNumber"

            Using scoSqlConnection As New SqlClient.SqlConnection(My.Settings.ConnectionString)

                'Open the connection
                scoSqlConnection.Open()

                'Create the command object and set its properties.
                Using cmdUpdate As New SqlClient.SqlCommand(strSqlCommand, scoSqlConnection)

                    'Add parameters
                    cmdUpdate.CommandTimeout = 30
                    cmdUpdate.Parameters.Add("@fldKillNumber", SqlDbType.BigInt).Value = lngfldKillNumber

                    cmdUpdate.Parameters.AddRange(aspParams)

                    cmdUpdate.ExecuteNonQuery()

                End Using

                'Close the connection
                scoSqlConnection.Close()

            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception

            'Some other error occurred while updating the record. Throw an
            'error back to the calling procedure.
            Throw New ApplicationException("clsPCSKILL.Update: Error updating record in table ""KILL"": " & exp.Message, exp)

        Finally

        End Try

    End Sub

#End Region 'Public Methods closing

End Class 'clsPcsKill closing
