''' <summary>
''' The result of InsertNewOrderWithDate, returned over SOAP.
''' </summary>
<Serializable()>
Public Class OrderInsertDetails
    Public Property Success As Boolean
    Public Property PONumber As String
    Public Property OrderedDate As Date
    Public Property DeliverDate As Date
    Public Property OrderID As Long
End Class
