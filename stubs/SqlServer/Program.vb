' Stand-in for Microsoft SQL Server, which can't be had here: a TDS listener on 127.0.0.1 that
' runs each statement on SQLite, one database file per database name in a data folder.
'   SqlServerStandIn --data DIR [--port 14330] [--verbose]     serve
'   SqlServerStandIn --data DIR --load CATALOG FILE             run a T-SQL script, split at GO lines
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Module Program

    Public Verbose As Boolean

    Public Function Main(astrArgs As String()) As Integer
        Dim strData As String = "data"
        Dim intPort As Integer = 14330
        Dim strLoadCatalog As String = Nothing
        Dim strLoadFile As String = Nothing
        Dim i As Integer = 0
        While i < astrArgs.Length
            Select Case astrArgs(i)
                Case "--data" : i += 1 : strData = astrArgs(i)
                Case "--port" : i += 1 : intPort = CInt(astrArgs(i))
                Case "--verbose" : Verbose = True
                Case "--load" : strLoadCatalog = astrArgs(i + 1) : strLoadFile = astrArgs(i + 2) : i += 2
                Case Else
                    Console.Error.WriteLine("unknown argument " & astrArgs(i))
                    Return 2
            End Select
            i += 1
        End While

        If strLoadCatalog IsNot Nothing Then
            Using ctlCatalog As New Catalog(strData, strLoadCatalog)
                For Each strBatch In Text.RegularExpressions.Regex.Split(File.ReadAllText(strLoadFile), "^\s*GO\s*$", Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
                    If strBatch.Trim() <> "" Then ctlCatalog.Execute(strBatch, Nothing, New List(Of StatementResult))
                Next
            End Using
            Return 0
        End If

        Dim tlListener As New TcpListener(IPAddress.Loopback, intPort)
        tlListener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & intPort & ", data in " & Path.GetFullPath(strData))
        Do
            Dim tcpClient As TcpClient = tlListener.AcceptTcpClient()
            tcpClient.NoDelay = True
            Dim thrSession As New Thread(Sub() Call New TdsSession(tcpClient, strData).Run()) With {.IsBackground = True}
            thrSession.Start()
        Loop
    End Function

End Module
