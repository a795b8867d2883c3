' Stand-in for SerialNET, a vendor's serial-port component that runs only behind its licence key.
' No key is valid for this stand-in: enabling or reading a port throws an exception that names the
' licence, so no scale is ever read. Disabling a port is allowed.

Namespace SerialNET

    Public Enum Parity
        None
        Odd
        Even
        Mark
    End Enum

    Public Enum StopBits
        One
        Two
    End Enum

    Public Class License
        Public Property LicenseKey As String
    End Class

    Public Class Port
        Public Property ComPort As Integer
        Public Property BaudRate As Integer
        Public Property ByteSize As Integer
        Public Property Parity As Parity
        Public Property StopBits As StopBits
        Public Property Timeout As Integer
        Public Property StartTrigger As String
        Public Property EndTrigger As String

        Public Property Enabled As Boolean
            Get
                Return False
            End Get
            Set(blnValue As Boolean)
                If blnValue Then Throw LicenceRefused()
            End Set
        End Property

        Public Function Read(strStart As String, strEnd As String, intTimeout As Integer) As String
            Throw LicenceRefused()
        End Function

        Private Shared Function LicenceRefused() As Exception
            Return New InvalidOperationException("SerialNET: no valid licence key, the port cannot be used.")
        End Function
    End Class

End Namespace
