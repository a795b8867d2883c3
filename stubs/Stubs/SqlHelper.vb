' Stand-in for Microsoft.ApplicationBlocks.Data.SqlHelper (the Data Access Application Block),
' which no package registry here serves: the ExecuteDataset, ExecuteNonQuery, ExecuteScalar and
' ExecuteReader overloads the web service calls, run through System.Data.SqlClient.
Imports System.Data.SqlClient

Namespace Microsoft.ApplicationBlocks.Data

    ''' <summary>
    ''' The procedure's parameters are asked of the server on every stored-procedure call here.
    ''' Microsoft's SqlHelper instead caches each procedure's derived set in SqlHelperParameterCache
    ''' after the first call and hands out clones.
    ''' </summary>
    Public NotInheritable Class SqlHelper

        Private Sub New()
        End Sub

        Public Shared Function ExecuteNonQuery(strConnectionString As String, cmtCommandType As CommandType, strCommandText As String, ParamArray aspParams As SqlParameter()) As Integer
            Using scConnection As New SqlConnection(strConnectionString)
                Return ExecuteNonQuery(scConnection, cmtCommandType, strCommandText, aspParams)
            End Using
        End Function

        Public Shared Function ExecuteNonQuery(scConnection As SqlConnection, cmtCommandType As CommandType, strCommandText As String, ParamArray aspParams As SqlParameter()) As Integer
            Return Run(scConnection, cmtCommandType, strCommandText, aspParams, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        Public Shared Function ExecuteNonQuery(strConnectionString As String, strSpName As String, ParamArray aobjValues As Object()) As Integer
            Using scConnection As New SqlConnection(strConnectionString)
                scConnection.Open()
                Return ExecuteNonQuery(scConnection, CommandType.StoredProcedure, strSpName, ProcedureParameters(scConnection, strSpName, aobjValues))
            End Using
        End Function

        Public Shared Function ExecuteDataset(strConnectionString As String, cmtCommandType As CommandType, strCommandText As String, ParamArray aspParams As SqlParameter()) As DataSet
            Using scConnection As New SqlConnection(strConnectionString)
                Return Run(scConnection, cmtCommandType, strCommandText, aspParams,
                           Function(cmd)
                               Dim dsData As New DataSet()
                               Using daAdapter As New SqlDataAdapter(cmd)
                                   daAdapter.Fill(dsData)
                               End Using
                               Return dsData
                           End Function)
            End Using
        End Function

        Public Shared Function ExecuteDataset(strConnectionString As String, strSpName As String, ParamArray aobjValues As Object()) As DataSet
            Using scConnection As New SqlConnection(strConnectionString)
                scConnection.Open()
                Return ExecuteDataset(strConnectionString, CommandType.StoredProcedure, strSpName, ProcedureParameters(scConnection, strSpName, aobjValues))
            End Using
        End Function

        Public Shared Function ExecuteScalar(strConnectionString As String, cmtCommandType As CommandType, strCommandText As String, ParamArray aspParams As SqlParameter()) As Object
            Using scConnection As New SqlConnection(strConnectionString)
                Return ExecuteScalar(scConnection, cmtCommandType, strCommandText, aspParams)
            End Using
        End Function

        Public Shared Function ExecuteScalar(scConnection As SqlConnection, cmtCommandType As CommandType, strCommandText As String, ParamArray aspParams As SqlParameter()) As Object
            Return Run(scConnection, cmtCommandType, strCommandText, aspParams, Function(cmd) cmd.ExecuteScalar())
        End Function

        ''' <summary>
        ''' A closed connection is opened for the call and closed again.
        ''' </summary>
        Public Shared Function ExecuteScalar(scConnection As SqlConnection, strSpName As String, ParamArray aobjValues As Object()) As Object
            Dim blnOpened As Boolean = scConnection.State <> ConnectionState.Open
            If blnOpened Then scConnection.Open()
            Try
                Return ExecuteScalar(scConnection, CommandType.StoredProcedure, strSpName, ProcedureParameters(scConnection, strSpName, aobjValues))
            Finally
                If blnOpened Then scConnection.Close()
            End Try
        End Function

        ''' <summary>
        ''' A connection opened here is closed when the reader is closed.
        ''' </summary>
        Public Shared Function ExecuteReader(scConnection As SqlConnection, cmtCommandType As CommandType, strCommandText As String, ParamArray aspParams As SqlParameter()) As SqlDataReader
            Dim blnOpened As Boolean = scConnection.State <> ConnectionState.Open
            If blnOpened Then scConnection.Open()
            Using cmd As SqlCommand = PrepareCommand(scConnection, cmtCommandType, strCommandText, aspParams)
                Dim drReader As SqlDataReader = cmd.ExecuteReader(If(blnOpened, CommandBehavior.CloseConnection, CommandBehavior.Default))
                ' Parameters are cleared here even when some are output parameters. Microsoft's
                ' version keeps them attached in that case, because output values are set only
                ' when the reader closes.
                cmd.Parameters.Clear()
                Return drReader
            End Using
        End Function

        Private Shared Function Run(Of T)(scConnection As SqlConnection, cmtCommandType As CommandType, strCommandText As String, aspParams As SqlParameter(), fnExecute As Func(Of SqlCommand, T)) As T
            Dim blnOpened As Boolean = scConnection.State <> ConnectionState.Open
            If blnOpened Then scConnection.Open()
            Try
                Using cmd As SqlCommand = PrepareCommand(scConnection, cmtCommandType, strCommandText, aspParams)
                    Try
                        Return fnExecute(cmd)
                    Finally
                        ' The caller's parameters are released so that they can be used again.
                        cmd.Parameters.Clear()
                    End Try
                End Using
            Finally
                If blnOpened Then scConnection.Close()
            End Try
        End Function

        Private Shared Function PrepareCommand(scConnection As SqlConnection, cmtCommandType As CommandType, strCommandText As String, aspParams As SqlParameter()) As SqlCommand
            Dim cmd As New SqlCommand(strCommandText, scConnection)
            cmd.CommandType = cmtCommandType
            If aspParams IsNot Nothing Then
                For Each spParam As SqlParameter In aspParams
                    If spParam Is Nothing Then Continue For
                    If spParam.Value Is Nothing AndAlso spParam.Direction <> ParameterDirection.Output Then spParam.Value = DBNull.Value
                    cmd.Parameters.Add(spParam)
                Next
            End If
            Return cmd
        End Function

        ''' <summary>
        ''' The procedure's parameters are found on the server and filled in order with the values,
        ''' which must be as many; a value that is itself a SqlParameter gives its Value.
        ''' With no values the procedure is called without parameters.
        ''' </summary>
        Private Shared Function ProcedureParameters(scConnection As SqlConnection, strSpName As String, aobjValues As Object()) As SqlParameter()
            If aobjValues Is Nothing OrElse aobjValues.Length = 0 Then Return New SqlParameter() {}
            Dim lstParams As New List(Of SqlParameter)
            Using cmd As New SqlCommand(strSpName, scConnection)
                cmd.CommandType = CommandType.StoredProcedure
                SqlCommandBuilder.DeriveParameters(cmd)
                For Each spParam As SqlParameter In cmd.Parameters
                    If spParam.Direction <> ParameterDirection.ReturnValue Then lstParams.Add(spParam)
                Next
                cmd.Parameters.Clear()
            End Using
            If lstParams.Count <> aobjValues.Length Then Throw New ArgumentException("Parameter count does not match Parameter Value count.")
            For intIndex As Integer = 0 To lstParams.Count - 1
                Dim objValue As Object = aobjValues(intIndex)
                If TypeOf objValue Is SqlParameter Then objValue = DirectCast(objValue, SqlParameter).Value
                lstParams(intIndex).Value = If(objValue, DBNull.Value)
            Next
            Return lstParams.ToArray()
        End Function

    End Class

End Namespace
