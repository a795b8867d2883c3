Imports System.Data.SqlClient

''' <summary>
''' Reads boning group and muscle data from MSABoningData.
''' </summary>
Public Class clsPCSMSABoningData

#Region " Public Methods "

    ''' <summary>
    ''' Returns one row per distinct fldMSABoningGroupID, in ascending order, in a table named
    ''' "MSABoningData". Fill opens a closed connection and closes it again, and leaves an open one
    ''' open.
    ''' </summary>
    Friend Shared Function GetMethods(ByVal SqlConnection As SqlClient.SqlConnection) As DataSet

        ' build select commandtext
        Dim SelectCmdText As String = "SELECT fldMSABoningGroupID FROM MSABoningData GROUP BY fldMSABoningGroupID ORDER BY fldMSABoningGroupID"

        Using SelectCmd As New SqlClient.SqlCommand(SelectCmdText, SqlConnection)

            ' create adapter and dataset
            Dim adap As New SqlClient.SqlDataAdapter(SelectCmd)
            Dim ds As New DataSet
            ' fill the dataset
            adap.Fill(ds, "MSABoningData")
            ' return dataset
            Return ds

        End Using

    End Function

    ''' <summary>
    ''' get DataSet where clause contains parameters and SORT order
    ''' </summary>
    ''' <param name="strOrderBy"></param>
    ''' <param name="aspParams"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, _
                                                ByVal ParamArray aspParams() As SqlParameter) As DataSet

        ' strOrderBy is appended after ORDER BY as given, so it must be a non-empty column list or
        ' the query fails. The connection is opened only after the SQL is built.
        Try

            Dim lstStr As New List(Of String)
            ' sql string
            Dim strSelectCmd As String

            ' get all parameters for the select
            strSelectCmd = "SELECT [fldMSABoningGroupID], [fldMSAMuscleCode], [fldMSAMuscleHangType], [fldMSABoningDataMuscleGRL], [fldMSABoningDataMuscleRST], [fldMSABoningDataMuscleSFR], [fldMSABoningDataMuscleTSL], [fldMSABoningDataMuscleSC], [fldMSABoningDataMuscleCN], [fldMSABoningDataMuscleSSB], [fldMSABoningDataMuscleYAK], [fldMSABoningDataMuscleSC2], [fldMSABoningDataMuscleSVD], [fldMSABoningDataMuscleRSC], [fldMSABoningDataMuscleSC1], [fldMSABoningDataMuscleCRN], [fldMSABoningDataMuscleActive], [fldMSABoningDataMuscleIndex] FROM [MSABoningData]"
            ' check if we have parameters
            For Each oParam As SqlParameter In aspParams
                'need to ensure param name starts with @
                If Not oParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & oParam.ParameterName)
                End If
                'add Like or equal
                If TypeOf oParam.Value Is String Then
                    ' String values are matched with LIKE, so the caller supplies any wildcards:
                    ' "AB%" matches values starting with AB, while "AB" matches only AB. Trim
                    ' strips "@" from both ends of the name.
                    lstStr.Add("[" & oParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & oParam.ParameterName)
                Else
                    lstStr.Add("[" & oParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & oParam.ParameterName)
                End If
            Next

            ' add the where and ands for exact parameters
            If lstStr.Count > 0 Then
                ' All conditions are ANDed. With no parameters there is no WHERE and every row is
                ' returned.
                strSelectCmd += " WHERE " & Join(lstStr.ToArray(), " AND ")
            End If
            ' add the order by
            strSelectCmd += " ORDER BY " & strOrderBy

            Using SqlConnection As New SqlClient.SqlConnection(My.Settings.ConnectionString)

                ' open the connection
                SqlConnection.Open()
                ' initialize the command object
                Using SqlCommand As New SqlClient.SqlCommand(strSelectCmd, SqlConnection)

                    ' add parameters
                    SqlCommand.CommandTimeout = 30
                    SqlCommand.Parameters.AddRange(aspParams)

                    'create adapter and dataset
                    Using daAdapter As New SqlClient.SqlDataAdapter(SqlCommand)
                        GetDataSetLikeSort = New DataSet()
                        'fill the dataset
                        daAdapter.Fill(GetDataSetLikeSort, "MSABoningData")
                    End Using

                End Using

                ' close the connection
                SqlConnection.Close()

            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception
            Throw New ApplicationException("clsPCSMSABoningData.GetDataSet: Error retrieving data from table ""MSABoningData"": " & exp.Message, exp)
        Finally

        End Try

    End Function 'GetDataSetLikeSort closing

#End Region 'Public Methods closing

End Class 'clsPCSMSABoningData closing
