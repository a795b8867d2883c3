' Stand-in for the Valtatia.Logging library (the vendor's logging component), which can't be had
' here: the module Log hands each entry to its listeners, and FileLogListener appends timestamped
' lines to a file.
Imports System.IO

Namespace Valtatia.Logging

    Public Enum LogLevel
        [Error] = 1
        Warning = 2
        Info = 3
        Debug = 4
        All = 5
    End Enum

    Public Class FileLogListener
        Private ReadOnly m_lvlLevel As LogLevel
        Private ReadOnly m_strFile As String
        Private ReadOnly m_objLock As New Object

        Public Sub New(lvlLevel As LogLevel, strFolder As String, strName As String)
            m_lvlLevel = lvlLevel
            Directory.CreateDirectory(strFolder)
            m_strFile = Path.Combine(strFolder, strName & ".log")
        End Sub

        Public Sub Write(lvlLevel As LogLevel, strMessage As String)
            If lvlLevel > m_lvlLevel Then Return
            SyncLock m_objLock
                File.AppendAllText(m_strFile, Format(Now, "yyyy-MM-dd HH:mm:ss.fff") & " " & lvlLevel.ToString().ToUpper() & " " & strMessage & Environment.NewLine)
            End SyncLock
        End Sub
    End Class

    Public Module Log
        Private ReadOnly ms_lstListeners As New List(Of FileLogListener)

        Public Sub AddListener(fllListener As FileLogListener)
            SyncLock ms_lstListeners
                ms_lstListeners.Add(fllListener)
            End SyncLock
        End Sub

        Public Sub LogError(strMessage As String, ex As Exception)
            Write(LogLevel.Error, strMessage & ": " & If(ex Is Nothing, "", ex.ToString()))
        End Sub

        Public Sub LogWarning(strMessage As String)
            Write(LogLevel.Warning, strMessage)
        End Sub

        Public Sub LogInfo(strMessage As String)
            Write(LogLevel.Info, strMessage)
        End Sub

        Public Sub LogDebug(strMessage As String)
            Write(LogLevel.Debug, strMessage)
        End Sub

        Private Sub Write(lvlLevel As LogLevel, strMessage As String)
            SyncLock ms_lstListeners
                For Each fllListener In ms_lstListeners
                    fllListener.Write(lvlLevel, strMessage)
                Next
            End SyncLock
        End Sub
    End Module

End Namespace
