Imports System.Data.SqlClient

''' <summary>
''' Reads grading cut/cook settings from MSACutCook.
''' </summary>
Public Class clsPCSMSACutCook

#Region " Public Methods "

    ''' <summary>
    ''' get DataSet where clause contains parameters and SORT order
    ''' </summary>
    ''' <param name="strOrderBy"></param>
    ''' <param name="scConnection"></param>
    ''' <param name="aspParams"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, _
                                            ByVal scConnection As SqlClient.SqlConnection, _
                                            ByVal ParamArray aspParams() As SqlParameter) As DataSet

        ' Filters by the given parameters and sorts by strOrderBy on the caller's connection. Fill
        ' opens a closed connection and closes it again. strOrderBy is appended as given, so an
        ' empty value makes the statement invalid.
        Try

            Dim lstStr As New List(Of String)
            ' sql string
            Dim strSelectCmd As String

            ' get all parameters for the select
            strSelectCmd = "SELECT [MSACutCookID], [MSACutCookIndex], [AlgorithmVersionNumber], [VersionDate], [CutCooks], [cut], [cook], [msgp], [mq0], [tl], [tx], [nhg], [atnsc], [tznsc], [atsc], [tzsc], [ucb], [bpb], [fsx], [xmbb], [vbib], [xhcwb], [iw], [hgp], [erfb], [pHub], [mfvb], [mapb], [sydb], [MSACutCookDate], [MSACutCookIsActive] FROM [MSACutCook]"
            ' check if we have parameters
            For Each oParam As SqlParameter In aspParams
                'need to ensure param name starts with @
                If Not oParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & oParam.ParameterName)
                End If
                'add LIKE or equal
                If TypeOf oParam.Value Is String Then
                    ' Strings match with LIKE, so the caller adds any wildcards; "A%" matches
                    ' every value starting with A. Trim strips "@" from both ends of the name.
                    lstStr.Add("[" & oParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & oParam.ParameterName)
                Else
                    ' All other values, DBNull included, use "=".
                    lstStr.Add("[" & oParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & oParam.ParameterName)
                End If
            Next

            ' add the where and ands for exact parameters
            If lstStr.Count > 0 Then
                ' Conditions are ANDed. With no parameters every row is returned, whatever
                ' MSACutCookIsActive holds.
                strSelectCmd += " WHERE " & Join(lstStr.ToArray(), " AND ")
            End If
            ' add the order by
            strSelectCmd += " ORDER BY " & strOrderBy

            Using SqlCommand As New SqlClient.SqlCommand(strSelectCmd, scConnection)

                ' add parameters
                SqlCommand.CommandTimeout = 30
                ' The caller's SqlParameter objects become part of this command's collection and
                ' cannot be added to another command afterwards.
                SqlCommand.Parameters.AddRange(aspParams)

                'create adapter and dataset
                Using daAdapter As New SqlClient.SqlDataAdapter(SqlCommand)
                    GetDataSetLikeSort = New DataSet()
                    'fill the dataset
                    daAdapter.Fill(GetDataSetLikeSort, "MSACutCook")
                End Using

            End Using

        Catch exp As Threading.ThreadAbortException
            ' A thread abort is rethrown unchanged; every other failure is wrapped in
            ' ApplicationException.
            Throw
        Catch exp As Exception
            Throw New ApplicationException("clsPCSMSACutCook.GetDataSet: Error retrieving data from table ""MSACutCook"": " & exp.Message, exp)
        Finally

        End Try

    End Function 'GetDataSetLikeSort closing

    ''' <summary>
    ''' get DataSet where clause contains parameters and SORT order
    ''' </summary>
    ''' <param name="strOrderBy"></param>
    ''' <param name="aspParams"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, _
                                        ByVal ParamArray aspParams() As SqlParameter) As DataSet

        ' Same query on a connection from My.Settings.ConnectionString. It is opened only after
        ' the SQL is built, so a bad parameter name fails without connecting.
        Try

            Dim lstStr As New List(Of String)
            ' sql string
            Dim strSelectCmd As String

            ' get all parameters for the select
            strSelectCmd = "SELECT [MSACutCookID], [MSACutCookIndex], [AlgorithmVersionNumber], [VersionDate], [CutCooks], [cut], [cook], [msgp], [mq0], [tl], [tx], [nhg], [atnsc], [tznsc], [atsc], [tzsc], [ucb], [bpb], [fsx], [xmbb], [vbib], [xhcwb], [iw], [hgp], [erfb], [pHub], [mfvb], [mapb], [sydb], [MSACutCookDate], [MSACutCookIsActive] FROM [MSACutCook]"
            ' check if we have parameters
            For Each oParam As SqlParameter In aspParams
                'need to ensure param name starts with @
                If Not oParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & oParam.ParameterName)
                End If
                'add LIKE or equal
                If TypeOf oParam.Value Is String Then
                    lstStr.Add("[" & oParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & oParam.ParameterName)
                Else
                    lstStr.Add("[" & oParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & oParam.ParameterName)
                End If
            Next

            ' add the where and ands for exact parameters
            If lstStr.Count > 0 Then
                strSelectCmd += " WHERE " & Join(lstStr.ToArray(), " AND ")
            End If
            ' add the order by
            strSelectCmd += " ORDER BY " & strOrderBy

            Using scoSqlConnection As New SqlClient.SqlConnection(My.Settings.ConnectionString)
                ' open the connection
                scoSqlConnection.Open()
                ' initialize the command object
                Using SqlCommand As New SqlClient.SqlCommand(strSelectCmd, scoSqlConnection)

                    ' add parameters
                    SqlCommand.CommandTimeout = 30
                    SqlCommand.Parameters.AddRange(aspParams)

                    'create adapter and dataset
                    Using daAdapter As New SqlClient.SqlDataAdapter(SqlCommand)
                        GetDataSetLikeSort = New DataSet()
                        'fill the dataset
                        daAdapter.Fill(GetDataSetLikeSort, "MSACutCook")
                    End Using

                End Using

                ' close the connection
                scoSqlConnection.Close()

            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception
            Throw New ApplicationException("clsPCSMSACutCook.GetDataSet: Error retrieving data from table ""MSACutCook"": " & exp.Message, exp)
        Finally

        End Try

    End Function 'GetDataSetLikeSort closing

#End Region 'Public Methods closing

End Class 'clsPCSMSACutCook closing
