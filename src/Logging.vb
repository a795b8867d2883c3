' Writes application log entries through the static Log class, attaching a file listener lazily on
' first use. Each public method first calls SetUpLogging, which attaches at most one
' FileLogListener when the LogPath setting is non-empty, and then writes at a fixed level: error,
' info, warning or debug. CallerMemberName fills in the calling member's name, so call sites
' usually pass nothing. Access and auth-failure entries add the client address from the current
' HTTP request.
Imports System.Runtime.CompilerServices
Imports Valtatia.Logging
Imports System.Web

Public Class Logging
    ''' <summary>
    ''' Stays Nothing until SetUpLogging finds a non-empty LogPath; once set it is never replaced,
    ''' so later calls attach nothing new.
    ''' </summary>
    Private Shared ms_fllFileLog As FileLogListener
    Private Shared ReadOnly ms_objLock As New Object

    Public Shared Sub LogException(ex As Exception, <CallerMemberName> Optional strCallerName As String = Nothing)
        SetUpLogging()
        ' Only an explicit Nothing from the caller reaches this branch, because otherwise the
        ' compiler supplies the member name.
        If strCallerName Is Nothing Then
            Log.LogError("Exception in unknown", ex)
        Else
            Log.LogError("Exception in " & strCallerName, ex)
        End If
    End Sub

    Public Shared Sub LogAccess(<CallerMemberName> Optional strCallerName As String = Nothing)
        SetUpLogging()
        If strCallerName IsNot Nothing Then
            Log.LogInfo("Request """ & strCallerName & """ from " & HttpContext.Current.Request.UserHostAddress)
        End If
    End Sub

    Public Shared Sub LogAuthFailure(<CallerMemberName> Optional strCallerName As String = Nothing)
        SetUpLogging()
        If strCallerName IsNot Nothing Then
            Log.LogWarning("Request """ & strCallerName & """ from " & HttpContext.Current.Request.UserHostAddress & " was denied due to aith failure.")
        End If
    End Sub

    ''' <summary>
    ''' The message parameter carries CallerMemberName, so a call with no argument logs the calling
    ''' member's own name as the message.
    ''' </summary>
    Public Shared Sub LogDebug(<CallerMemberName> Optional strMessage As String = Nothing)
        SetUpLogging()
        If strMessage IsNot Nothing Then
            Log.LogDebug(strMessage)
        End If
    End Sub

    Private Shared Sub SetUpLogging()
        ' One request at a time checks and attaches, so two first calls attach one listener.
        SyncLock ms_objLock
            ' While LogPath is empty the field stays Nothing, so this check runs again on every
            ' later call.
            If ms_fllFileLog Is Nothing AndAlso Not String.IsNullOrEmpty(My.Settings.LogPath) Then
                ms_fllFileLog = New FileLogListener(LogLevel.All, My.Settings.LogPath, "Log")
                Log.AddListener(ms_fllFileLog)
            End If
        End SyncLock
    End Sub
End Class
