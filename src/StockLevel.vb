''' <summary>
''' This is a plain data holder with no validation; unset properties stay 0, False or Nothing.
''' </summary>
<Serializable()>
Public Class StockLevel
    ' Item details:
    Public Property ProductCode As String

    ' Properties used when adding a new inventory item:
    Public Property Description As String
    Public Property WeightBased As Boolean
    Public Property PriceExTax As Decimal
    Public Property PriceIncTax As Decimal
    Public Property Cost As Decimal
    Public Property Taxable As Boolean

    ' Quantities
    Public Property Quantity As Decimal
    Public Property Weight As Decimal
End Class
