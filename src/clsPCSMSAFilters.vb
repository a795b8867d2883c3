Imports System.Data.SqlClient

''' <summary>
''' Reads the grading filter definitions from MSAFilters.
''' </summary>
Public Class clsPCSMSAFilters

#Region " Public Methods "

    ''' <summary>
    ''' Returns every row of MSAFilters in a table named "MSAFilters", with no filtering on
    ''' MSAFiltersActive, so callers must check that column. Fill opens a closed scConnection and
    ''' closes it again, and leaves an open one open.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection) As DataSet

        Try

            'Set the SELECT statement for the data adapter to use when
            'retrieving the data
            Dim strSelectCmd As String = "SELECT [MSAFiltersID], [MSAFiltersGroupID], [MSAFiltersDescription], [MSAFiltersField], [MSAFiltersMode], [MSAFiltersOperator], [MSAFiltersValue], [MSAFiltersValueTo], [MSAFiltersDate], [MSAFiltersActive] FROM [MSAFilters]"

            'Create the command object and set its properties.
            Using cmdSelect As New SqlClient.SqlCommand(strSelectCmd, scConnection)

                ' Timeout is in seconds, and 30 is also the SqlCommand default.
                cmdSelect.CommandTimeout = 30

                'Instantiate the data adapter based on the SELECT data of the
                'command object and fill the dataset with the result
                Using adAdapter As New SqlDataAdapter(cmdSelect)

                    'Instantiate the dataset
                    GetDataSet = New DataSet()

                    'Fill the dataset
                    adAdapter.Fill(GetDataSet, "MSAFilters")

                End Using
            End Using

        Catch exp As Threading.ThreadAbortException
            ' A thread abort is rethrown unchanged; every other failure is wrapped in
            ' ApplicationException.
            Throw
        Catch exp As Exception

            'Some other error occurred while retrieving the data. Throw an
            'error back to the calling procedure.
            Throw New ApplicationException("clsPCSMSAFilters.GetDataSet: Error retrieving data from table ""MSAFilters"": " & exp.Message, exp)

        Finally

        End Try

    End Function 'GetDataSet closing

    ''' <summary>
    ''' Same query on a connection opened and closed here. The Using block also closes it when the
    ''' fill throws.
    ''' </summary>
    Friend Shared Function GetDataSet() As DataSet

        Try

            'Set the SELECT statement for the data adapter to use when
            'retrieving the data
            Dim strSelectCmd As String = "SELECT [MSAFiltersID], [MSAFiltersGroupID], [MSAFiltersDescription], [MSAFiltersField], [MSAFiltersMode], [MSAFiltersOperator], [MSAFiltersValue], [MSAFiltersValueTo], [MSAFiltersDate], [MSAFiltersActive] FROM [MSAFilters]"

            'Create the connection object to
            'the appropriate database. The
            'appropriate connection string is
            'located in the web.config file.
            Using scoSqlConnection As New SqlClient.SqlConnection(My.Settings.ConnectionString)

                'Open the connection
                scoSqlConnection.Open()

                'Create the command object and set its properties.
                Using cmdSelect As New SqlClient.SqlCommand(strSelectCmd, scoSqlConnection)

                    cmdSelect.CommandTimeout = 30

                    'Instantiate the data adapter based on the SELECT data of the
                    'command object and fill the dataset with the result
                    Using adAdapter As New SqlDataAdapter(cmdSelect)

                        'Instantiate the dataset
                        GetDataSet = New DataSet()

                        'Fill the dataset
                        adAdapter.Fill(GetDataSet, "MSAFilters")

                    End Using
                End Using

                'Close the connection
                scoSqlConnection.Close()

            End Using

        Catch exp As Threading.ThreadAbortException
            Throw
        Catch exp As Exception

            'Some other error occurred while retrieving the data. Throw an
            'error back to the calling procedure.
            Throw New ApplicationException("clsPCSMSAFilters.GetDataSet: Error retrieving data from table ""MSAFilters"": " & exp.Message, exp)

        Finally

        End Try

    End Function 'GetDataSet closing

#End Region 'Public Methods closing

End Class 'clsPCSMSAFilters closing
