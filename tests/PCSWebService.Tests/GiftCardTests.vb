' Each test deletes its gift cards by code first, so reruns on the shared database start from the
' same rows. It then drives RemoteGiftCard's shared create and load functions and its instance
' methods over one open connection. It checks both the object's own fields and a fresh load of the
' stored row, which shows that each change reached the database. It also checks the GiftCardLog
' rows that every create, activation and balance change is expected to leave.
Imports System.Data.SqlClient

''' <summary>
''' RemoteGiftCard on an open connection to database SMS, as its callers use it.
''' </summary>
Public Class GiftCardTests

    ''' <summary>
    ''' The caller owns the returned open connection; every test disposes it through Using.
    ''' </summary>
    Private Shared Function OpenSMS() As SqlConnection
        Dim scConnection As New SqlConnection(Settings().ConnectionStringSMS)
        scConnection.Open()
        Return scConnection
    End Function

    ''' <summary>
    ''' Rows are sorted by Operation text, not by time, so the order is alphabetical: Activate,
    ''' AddValue, Create, DeductValue, Recreate. A null amount prints as "-" and amounts print with
    ''' two decimals, e.g. a creation with 50 at Shop 1 gives "Create - - 50.00 Shop 1".
    ''' </summary>
    Private Shared Function LogOf(intCard As Integer) As String
        Dim dsLog As DataSet = NewService().GetDataSetSMS("SELECT Operation, AmountAdded, AmountDeducted, NewBalance, SiteName FROM GiftCardLog WHERE GiftCardID = " & intCard)
        Return String.Join(";", dsLog.Tables(0).Rows.Cast(Of DataRow).OrderBy(Function(r) r(0).ToString()).
            Select(Function(r) CStr(r(0) & " " & If(IsDBNull(r(1)), "-", CDec(r(1)).ToString("0.00")) & " " & If(IsDBNull(r(2)), "-", CDec(r(2)).ToString("0.00")) & " " & CDec(r(3)).ToString("0.00") & " " & r(4))))
    End Function

    <Fact>
    Public Sub CreatingACardMakesAnInactivePlaceholderOnlyOnce()
        RunSql("DELETE FROM GiftCard WHERE Code = 'GC-NEW'", True)
        Using scConnection = OpenSMS()
            Dim rgcCard As RemoteGiftCard = RemoteGiftCard.CreateGiftCard(scConnection, "GC-NEW", 50D, "Shop 1", #12/31/2027#)
            Assert.False(rgcCard.Active)
            Dim rgcLoaded As RemoteGiftCard = RemoteGiftCard.LoadGiftCardByCode(scConnection, "GC-NEW")
            Assert.Equal(rgcCard.GiftCardID, rgcLoaded.GiftCardID)
            Assert.Equal(50D, rgcLoaded.InitialValue)
            Assert.False(rgcLoaded.IsVariable)
            Assert.Equal(#12/31/2027#, rgcLoaded.Expiry.Value)
            ' An inactive card is made again with the new amount; an active one is refused.
            Dim rgcRecreated As RemoteGiftCard = RemoteGiftCard.CreateGiftCard(scConnection, "GC-NEW", 75D, "Shop 2", Nothing)
            Assert.Null(rgcRecreated.Expiry)
            Dim rgcAgain As RemoteGiftCard = RemoteGiftCard.LoadGiftCardByID(scConnection, rgcCard.GiftCardID)
            Assert.Equal(75D, rgcAgain.CurrentValue)
            Assert.Null(rgcAgain.Expiry)
            Assert.Equal("Create - - 50.00 Shop 1;Recreate - - 75.00 Shop 2", LogOf(rgcCard.GiftCardID))
            rgcAgain.ActivateGiftCard(scConnection, "Shop 2")
            ' Once the card is active, creating the same code again is refused with
            ' ApplicationException.
            Assert.Throws(Of ApplicationException)(Function() RemoteGiftCard.CreateGiftCard(scConnection, "GC-NEW", 10D, "Shop 3", Nothing))
            ' An unknown code throws rather than giving Nothing.
            Assert.Throws(Of ApplicationException)(Function() RemoteGiftCard.LoadGiftCardByCode(scConnection, "GC-NONE"))
        End Using
    End Sub

    <Fact>
    Public Sub FixedAndVariableCardsActivateWithTheirValue()
        RunSql("DELETE FROM GiftCard WHERE Code IN ('GC-FIX', 'GC-VAR')", True)
        Using scConnection = OpenSMS()
            Dim rgcFixed As RemoteGiftCard = RemoteGiftCard.CreateGiftCard(scConnection, "GC-FIX", 40D, "Shop 1", Nothing)
            ' A fixed-value card refuses an amount at activation.
            Assert.Throws(Of ApplicationException)(Sub() rgcFixed.ActivateGiftCard(scConnection, 25D, "Shop 1"))
            rgcFixed.ActivateGiftCard(scConnection, "Shop 1")
            Assert.True(rgcFixed.Active)
            Assert.Equal(40D, rgcFixed.CurrentValue)
            Dim rgcLoaded As RemoteGiftCard = RemoteGiftCard.LoadGiftCardByID(scConnection, rgcFixed.GiftCardID)
            Assert.True(rgcLoaded.Active)
            Assert.Equal(rgcFixed.Activated, rgcLoaded.Activated)
            ' A second activation of the same card throws.
            Assert.Throws(Of ApplicationException)(Sub() rgcFixed.ActivateGiftCard(scConnection, "Shop 1"))

            ' A card without an initial value takes the amount given when it is activated.
            RunSql("INSERT INTO GiftCard (Code, Created, Active) VALUES ('GC-VAR', GETDATE(), 0)", True)
            Dim rgcVariable As RemoteGiftCard = RemoteGiftCard.LoadGiftCardByCode(scConnection, "GC-VAR")
            Assert.True(rgcVariable.IsVariable)
            ' A variable card cannot be activated without an amount.
            Assert.Throws(Of ApplicationException)(Sub() rgcVariable.ActivateGiftCard(scConnection, "Shop 1"))
            rgcVariable.ActivateGiftCard(scConnection, 33D, "Shop 1")
            Dim rgcReloaded As RemoteGiftCard = RemoteGiftCard.LoadGiftCardByCode(scConnection, "GC-VAR")
            Assert.True(rgcReloaded.Active)
            Assert.Equal(33D, rgcReloaded.CurrentValue)
            Assert.Equal(rgcVariable.Activated, rgcReloaded.Activated)
            ' A variable placeholder made again with an amount is a fixed-value card.
            RunSql("DELETE FROM GiftCard WHERE Code = 'GC-VAR2'; INSERT INTO GiftCard (Code, Created, Active) VALUES ('GC-VAR2', GETDATE(), 0)", True)
            RemoteGiftCard.CreateGiftCard(scConnection, "GC-VAR2", 15D, "Shop 1", Nothing).ActivateGiftCard(scConnection, "Shop 1")
            ' Only GC-VAR's log is checked: its activation records 33.00 added, unlike a fixed
            ' card's activation (see the other log test), which records no amount.
            Assert.Equal("Activate 33.00 - 33.00 Shop 1", LogOf(rgcVariable.GiftCardID))
        End Using
    End Sub

    <Fact>
    Public Sub BalanceChangesAreLoggedAndAShortfallIsRolledBack()
        RunSql("DELETE FROM GiftCard WHERE Code = 'GC-USE'", True)
        Using scConnection = OpenSMS()
            Dim rgcCard As RemoteGiftCard = RemoteGiftCard.CreateGiftCard(scConnection, "GC-USE", 20D, "Shop 1", Nothing)
            ' Deducting from a card that is not yet active throws.
            Assert.Throws(Of ApplicationException)(Sub() rgcCard.DeductValueFromCard(scConnection, 5D, "Shop 1"))
            rgcCard.ActivateGiftCard(scConnection, "Shop 1")
            rgcCard.DeductValueFromCard(scConnection, 7.5D, "Shop 2")
            Assert.Equal(12.5D, rgcCard.CurrentValue)
            rgcCard.AddValueToCard(scConnection, 10D, "Shop 3")
            Assert.Equal(22.5D, rgcCard.CurrentValue)
            ' 30 exceeds the 22.50 balance, so it is refused and leaves no log row.
            Assert.Throws(Of ApplicationException)(Sub() rgcCard.DeductValueFromCard(scConnection, 30D, "Shop 2"))
            ' Spent elsewhere: the stored balance is lower than this object knows, so the
            ' deduction goes below zero and is rolled back.
            RunSql("UPDATE GiftCard SET CurrentValue = 3 WHERE GiftCardID = " & rgcCard.GiftCardID, True)
            ' 3 - 5 = -2 in the database, so the deduction is rolled back. The stored value stays
            ' 3, and the expected log has no row for it.
            Assert.Throws(Of ApplicationException)(Sub() rgcCard.DeductValueFromCard(scConnection, 5D, "Shop 2"))
            Assert.Equal(3D, RemoteGiftCard.LoadGiftCardByID(scConnection, rgcCard.GiftCardID).CurrentValue)
            Assert.Equal("Activate - - 20.00 Shop 1;AddValue 10.00 - 22.50 Shop 3;Create - - 20.00 Shop 1;DeductValue - 7.50 12.50 Shop 2", LogOf(rgcCard.GiftCardID))
        End Using
    End Sub

    <Fact>
    Public Sub SetExpiryChangesOnlyAnExistingCard()
        RunSql("DELETE FROM GiftCard WHERE Code = 'GC-EXP'", True)
        Using scConnection = OpenSMS()
            Dim rgcCard As RemoteGiftCard = RemoteGiftCard.CreateGiftCard(scConnection, "GC-EXP", 5D, "Shop 1", Nothing)
            rgcCard.SetExpiry(scConnection, #3/31/2028#)
            Assert.Equal(#3/31/2028#, RemoteGiftCard.LoadGiftCardByID(scConnection, rgcCard.GiftCardID).Expiry.Value)
            rgcCard.SetExpiry(scConnection, Nothing)
            Assert.Null(RemoteGiftCard.LoadGiftCardByID(scConnection, rgcCard.GiftCardID).Expiry)
            ' -5 is not a stored id, so SetExpiry has no row to change and throws.
            Dim rgcMissing As New RemoteGiftCard With {.GiftCardID = -5}
            Assert.Throws(Of ApplicationException)(Sub() rgcMissing.SetExpiry(scConnection, #1/1/2029#))
        End Using
    End Sub

End Class
