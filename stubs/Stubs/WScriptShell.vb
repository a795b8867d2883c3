' Stand-in for the Windows Script Host shell object (COM ProgId "WScript.Shell"), which the
' service makes with CreateObject to start programs. Under Mono CreateObject finds this class by
' its ProgId. Run starts the program named first on the command line (quoted or up to the first
' space) with the rest as its arguments, and does not wait for it.
Imports System.Diagnostics
Imports System.Runtime.InteropServices

Namespace WScript

    <ProgId("WScript.Shell")>
    Public Class Shell

        Public Function Run(strCommand As String, Optional intWindowStyle As Integer = 1, Optional blnWaitOnReturn As Boolean = False) As Integer
            Dim strLine As String = strCommand.Trim()
            Dim strProgram As String
            Dim strArguments As String
            If strLine.StartsWith("""") Then
                Dim intEnd As Integer = strLine.IndexOf(""""c, 1)
                strProgram = strLine.Substring(1, intEnd - 1)
                strArguments = strLine.Substring(intEnd + 1).Trim()
            Else
                Dim intEnd As Integer = strLine.IndexOf(" "c)
                strProgram = If(intEnd < 0, strLine, strLine.Substring(0, intEnd))
                strArguments = If(intEnd < 0, "", strLine.Substring(intEnd + 1).Trim())
            End If
            Dim prcProgram As Process = Process.Start(New ProcessStartInfo(strProgram, strArguments) With {.UseShellExecute = False})
            If blnWaitOnReturn Then
                prcProgram.WaitForExit()
                Return prcProgram.ExitCode
            End If
            Return 0
        End Function

    End Class

End Namespace
