' Drives the BarTender label program by running a command line made of the configured executable
' path plus switches, with helpers to start it, close it, detect its window and print a label that
' fills one query prompt. Printing validates the prompt name and quotes the file and value
' arguments before the command is sent. DAHandler saves a DataTable's pending changes through
' stored procedures whose parameters are read from the database and mapped to same-named columns.
' PrivilegeException is a plain exception type.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.HttpContext
Imports Microsoft.VisualBasic.CallType
Imports System.Security.Cryptography
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Reflection
Imports System.Web.UI.WebControls
Imports System.Web.Mail
Imports PCSWebService.DateAndTimeFormat
Imports PCSWebService.LoginAttemptResult
Imports PCSWebService.UserSecurityLog
Imports DataDecipherAndCipher
Imports PCSWebService.GeneralOnlineUsers
Imports Valtatia.Logging

Module mdlGeneralBartender
#Region "  Send Commands to Bartender "
    ''' <summary>
    ''' The executable path is wrapped in quotes, followed by a space and the switches, and run
    ''' minimized without focus through WScript.Shell. True means only that Run was called, since
    ''' the call does not wait for BarTender to finish. Any exception leaves the default result,
    ''' False.
    ''' </summary>
    Public Function SendCommandsToBartender(ByVal strCommand) As Boolean
        Try
            Dim objShell
            objShell = CreateObject("WScript.Shell")
            Dim strServerPath As String
            strServerPath = GetConfigKeyValue("ServerBartenderPath")
            Dim strFullCommand As String
            strFullCommand = """" & strServerPath & """ " & strCommand
            objShell.Run(strFullCommand, vbMinimizedNoFocus)
            SendCommandsToBartender = True
        Catch ex As Exception
            ' Errors are logged, not rethrown; callers see a failure as False.
            Log.LogError("SendCommandsToBartender", ex)
        End Try
    End Function

    Public Sub OpenBartenderSilent()
        Try
            SendCommandsToBartender("")
        Catch ex As Exception
            Log.LogError("OpenBartenderSilent", ex)
        End Try
    End Sub
    Public Sub CloseBartender()
        Try
            Dim intLooper As Integer = 5
            ' The running check comes before each "/X" send, so at most five close commands go
            ' out, and fewer if the window disappears sooner.
            Do While CheckBartenderRunning() And intLooper > 0
                SendCommandsToBartender("/X")
                intLooper -= 1
            Loop
        Catch ex As Exception
            Log.LogError("CloseBartender", ex)
        End Try
    End Sub
    Public Function CheckBartenderRunning() As Boolean

        Dim tb As DataTable
        Try
            tb = GetActiveProcesses()
            For Each dr As DataRow In tb.Rows
                ' The comparison is case-sensitive and uses only the first nine characters of the
                ' caption. One matching row is enough to return True. No match, or an error,
                ' leaves False.
                If Mid(dr.Item("WindowCaption"), 1, 9) = "BarTender" Then CheckBartenderRunning = True
            Next
        Catch ex As Exception
            Log.LogError("CheckBartenderRunning", ex)
        End Try
    End Function

    Public Function BarTenderPrintLabelWithQueryPrompt(ByVal strFileName As String, ByVal intQty As Integer, ByVal strPromptName As String, ByVal strPromptValue As String)
        Try
            ' The prompt name goes after "/?" without quotes, so a quote, space, tab or line break
            ' in it would split or corrupt the argument. A null name passes and produces an empty
            ' name.
            If strPromptName IsNot Nothing AndAlso strPromptName.IndexOfAny(New Char() {""""c, " "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
                Throw New ArgumentException("The prompt name contains characters that are not allowed.", "strPromptName")
            End If
            ' For example, file C:\L.btw, quantity 2, prompt Lot and value A1 give /F="C:\L.btw"
            ' /P /S /MAX /C=2 /?Lot="A1". On an exception the function returns Nothing, because it
            ' declares no return type.
            BarTenderPrintLabelWithQueryPrompt = SendCommandsToBartender("/F=" & QuoteBartenderArgument(strFileName) & " /P /S /MAX /C=" & intQty & " /?" & strPromptName & "=" & QuoteBartenderArgument(strPromptValue))
        Catch ex As Exception
            Log.LogError("BarTenderPrintLabelWithQueryPrompt", ex)
        End Try
    End Function

    Private Function QuoteBartenderArgument(ByVal strValue As String) As String
        If strValue Is Nothing Then strValue = ""
        If strValue.IndexOf(""""c) >= 0 Then
            Throw New ArgumentException("Double quotes are not allowed in label print arguments.")
        End If
        ' Trailing backslashes are doubled so the closing quote is not read as escaped under
        ' Windows argument parsing. For example, C:\Labels\ becomes "C:\Labels\\". A null value
        ' becomes "".
        Dim intTrailing As Integer = strValue.Length - strValue.TrimEnd("\"c).Length
        Return """" & strValue & New String("\"c, intTrailing) & """"
    End Function

#End Region


End Module
Public Class DAHandler

    Public Shared Function SubmitChanges(ByRef tbl As DataTable, ByVal strConnectionString As String, ByVal spUpDateName As String, ByVal spInsertName As String, ByVal spDeleteName As String) As Boolean
        Try
            Dim da As New SqlClient.SqlDataAdapter

            If spUpDateName <> "" Then da.UpdateCommand = CreateUpdateViaSPCommand(spUpDateName, strConnectionString)
            If spInsertName <> "" Then da.InsertCommand = CreateInsertViaSPCommand(spInsertName, strConnectionString)
            If spDeleteName <> "" Then da.DeleteCommand = CreateDeleteViaSPCommand(spDeleteName, strConnectionString)
            ' Rows that fail get a RowError and updating carries on. A True result therefore does
            ' not prove every row saved, so check tbl.HasErrors.
            da.ContinueUpdateOnError = True
            da.Update(tbl)
        Catch ex As Exception
            Throw
        End Try

        Return True

    End Function


    Private Shared Function CreateUpdateViaSPCommand(ByVal spName As String, ByVal strConn As String) As SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection(strConn)
        Dim cmd As New SqlClient.SqlCommand(spName, conn)

        cmd.CommandType = CommandType.StoredProcedure

        Dim cb As New SqlClient.SqlCommandBuilder
        conn.Open()
        Try
            SqlClient.SqlCommandBuilder.DeriveParameters(cmd)
        Finally
            conn.Close()
        End Try

        Dim pr As SqlClient.SqlParameter
        For Each pr In cmd.Parameters
            pr.SourceVersion = DataRowVersion.Current
            pr.SourceColumn = pr.ParameterName.Remove(0, 1)
        Next

        Return cmd
    End Function
    ''' <summary>
    ''' This builds the insert command the same way as the update command, reading the Current row
    ''' values.
    ''' </summary>
    Private Shared Function CreateInsertViaSPCommand(ByVal spName As String, ByVal strConn As String) As SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection(strConn)
        Dim cmd As New SqlClient.SqlCommand(spName, conn)

        cmd.CommandType = CommandType.StoredProcedure

        Dim cb As New SqlClient.SqlCommandBuilder
        conn.Open()
        Try
            SqlClient.SqlCommandBuilder.DeriveParameters(cmd)
        Finally
            conn.Close()
        End Try

        Dim pr As SqlClient.SqlParameter
        For Each pr In cmd.Parameters
            pr.SourceVersion = DataRowVersion.Current
            pr.SourceColumn = pr.ParameterName.Remove(0, 1)
        Next

        Return cmd
    End Function
    ''' <summary>
    ''' This builds the delete command the same way as the update and insert commands.
    ''' </summary>
    Private Shared Function CreateDeleteViaSPCommand(ByVal spName As String, ByVal strConn As String) As SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection(strConn)
        Dim cmd As New SqlClient.SqlCommand(spName, conn)

        cmd.CommandType = CommandType.StoredProcedure

        Dim cb As New SqlClient.SqlCommandBuilder
        conn.Open()
        Try
            SqlClient.SqlCommandBuilder.DeriveParameters(cmd)
        Finally
            conn.Close()
        End Try

        Dim pr As SqlClient.SqlParameter
        For Each pr In cmd.Parameters
            pr.SourceVersion = DataRowVersion.Current
            pr.SourceColumn = pr.ParameterName.Remove(0, 1)
        Next

        Return cmd
    End Function


End Class
Public Class PrivilegeException
    Inherits Exception

    ''' <summary>
    ''' With no message given, the base Exception's default message is used.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
