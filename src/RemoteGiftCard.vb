' Maps rows of a GiftCard table to objects and runs each card's lifecycle against SQL Server over
' an open connection the caller supplies. CreateGiftCard makes an inactive card, or refreshes an
' existing inactive one with the same code. One of two ActivateGiftCard overloads then turns it
' on: fixed-value cards (InitialValue set) keep their stored value, and variable cards
' (InitialValue NULL) take an amount given at activation. Active cards change balance through
' DeductValueFromCard and AddValueToCard. Creation, activation and balance changes each insert a
' GiftCardLog row through RecordLog in the same transaction, so the change and its log commit
' together. Instance methods check the in-memory flags first, re-check against the database, and
' then copy the values the database returns back onto the object.
Imports System.Data.SqlClient

<Serializable()>
Public Class RemoteGiftCard
    Public Property GiftCardID As Integer
    Public Property Code As String
    Public Property Created As DateTime
    ''' <summary>
    ''' Left at DateTime's default value when the Activated column is NULL, so use Active rather
    ''' than this date to tell whether a card is activated.
    ''' </summary>
    Public Property Activated As DateTime
    ''' <summary>
    ''' Stays zero for variable cards, whose InitialValue column is NULL until activation.
    ''' </summary>
    Public Property InitialValue As Decimal
    Public Property CurrentValue As Decimal
    ''' <summary>
    ''' Derived on load rather than copied: true only when the Active column is set and both
    ''' Activated and CurrentValue are non-NULL.
    ''' </summary>
    Public Property Active As Boolean
    ''' <summary>
    ''' Not a column: true when InitialValue is NULL, which means the amount is chosen when the card
    ''' is activated.
    ''' </summary>
    Public Property IsVariable As Boolean
    Public Property Expiry As Nullable(Of Date)

    ''' <summary>
    ''' Loads exactly one card by key and throws ApplicationException when no row matches. Every
    ''' GetXxx ordinal below follows the SELECT list (0 GiftCardID through 7 Expiry), so reordering
    ''' that list shifts every read.
    ''' </summary>
    Public Shared Function LoadGiftCardByID(scConnection As SqlConnection, intGiftCardID As Integer) As RemoteGiftCard
        '  Construct the SQL query
        Dim strSQL As String = "SELECT [GiftCardID], [Code], [Created], " _
                    & "[Activated], [InitialValue], [CurrentValue], [Active], [Expiry] FROM [GiftCard] WHERE [GiftCardID] = @GiftCardID"

        '  Process the query
        Using cmdCommand As New SqlCommand(strSQL, scConnection)
            ' Load values for each parameter
            cmdCommand.CommandTimeout = 5
            cmdCommand.Parameters.Add("@GiftCardID", SqlDbType.Int).Value = intGiftCardID

            ' Execute the command
            Using drReader As SqlDataReader = cmdCommand.ExecuteReader()
                ' The Finally block closes the reader even when the not-found exception is thrown.
                Try
                    ' Read scalar fields
                    If Not drReader.Read() Then
                        Throw New ApplicationException("Gift card not found.")
                    End If

                    Dim pcsGiftCard As RemoteGiftCard = New RemoteGiftCard()
                    pcsGiftCard.GiftCardID = drReader.GetInt32(0)
                    ' Code and Created are read without a NULL check, so a NULL in either column
                    ' throws here.
                    pcsGiftCard.Code = drReader.GetString(1)
                    pcsGiftCard.Created = drReader.GetDateTime(2)
                    If Not drReader.IsDBNull(3) Then
                        pcsGiftCard.Activated = drReader.GetDateTime(3)
                    End If
                    ' Example: a row with Active = 1 but a NULL CurrentValue loads as inactive.
                    ' The activation methods then pass their in-memory check, but their database
                    ' re-check sees the column set and throws "already active".
                    pcsGiftCard.Active = drReader.GetBoolean(6) AndAlso (Not drReader.IsDBNull(3)) AndAlso (Not drReader.IsDBNull(5))
                    ' Example: a NULL InitialValue gives IsVariable True and InitialValue 0; a
                    ' stored 25.00 gives IsVariable False and InitialValue 25.00.
                    If drReader.IsDBNull(4) Then
                        pcsGiftCard.IsVariable = True
                    Else
                        pcsGiftCard.IsVariable = False
                        pcsGiftCard.InitialValue = drReader.GetDecimal(4)
                    End If
                    ' A NULL balance leaves CurrentValue at 0, and under the Active rule above
                    ' such a card never loads as active.
                    If Not drReader.IsDBNull(5) Then
                        pcsGiftCard.CurrentValue = drReader.GetDecimal(5)
                    End If
                    ' Expiry is the only field where NULL stays distinct from a default value,
                    ' because the property is Nullable.
                    If Not drReader.IsDBNull(7) Then
                        pcsGiftCard.Expiry = drReader.GetDateTime(7)
                    End If

                    ' Return object
                    Return pcsGiftCard
                Finally
                    ' Explicitly Close DataReader.
                    drReader.Close()
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Uses the same row mapping as LoadGiftCardByID but looks the card up by Code. It also checks
    ''' for a second row, so a duplicated code throws instead of returning whichever row came first.
    ''' </summary>
    Public Shared Function LoadGiftCardByCode(scConnection As SqlConnection, strCode As String) As RemoteGiftCard
        '  Construct the SQL query
        Dim strSQL As String = "SELECT [GiftCardID], [Code], [Created], " _
                    & "[Activated], [InitialValue], [CurrentValue], [Active], [Expiry] FROM [GiftCard] WHERE [Code] = @Code"

        '  Process the query
        Using cmdCommand As New SqlCommand(strSQL, scConnection)
            ' Load values for each parameter
            cmdCommand.CommandTimeout = 5
            cmdCommand.Parameters.Add("@Code", SqlDbType.VarChar).Value = strCode

            ' Execute the command
            Using drReader As SqlDataReader = cmdCommand.ExecuteReader()
                Try
                    ' Read scalar fields
                    If Not drReader.Read() Then
                        Throw New ApplicationException("Gift card not found.")
                    End If

                    Dim pcsGiftCard As RemoteGiftCard = New RemoteGiftCard()
                    pcsGiftCard.GiftCardID = drReader.GetInt32(0)
                    pcsGiftCard.Code = drReader.GetString(1)
                    pcsGiftCard.Created = drReader.GetDateTime(2)
                    If Not drReader.IsDBNull(3) Then
                        pcsGiftCard.Activated = drReader.GetDateTime(3)
                    End If
                    pcsGiftCard.Active = drReader.GetBoolean(6) AndAlso (Not drReader.IsDBNull(3)) AndAlso (Not drReader.IsDBNull(5))
                    If drReader.IsDBNull(4) Then
                        pcsGiftCard.IsVariable = True
                    Else
                        pcsGiftCard.IsVariable = False
                        pcsGiftCard.InitialValue = drReader.GetDecimal(4)
                    End If
                    If Not drReader.IsDBNull(5) Then
                        pcsGiftCard.CurrentValue = drReader.GetDecimal(5)
                    End If
                    If Not drReader.IsDBNull(7) Then
                        pcsGiftCard.Expiry = drReader.GetDateTime(7)
                    End If

                    ' The second Read runs before the return, so the caller never receives one
                    ' card out of several with the same code.
                    If drReader.Read Then
                        ' Should not happen...
                        Throw New ApplicationException("Multiple gift cards found for this code.")
                    End If

                    ' Return object
                    Return pcsGiftCard
                Finally
                    ' Explicitly Close DataReader.
                    drReader.Close()
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The pre-check on Code picks one of three outcomes. No row: insert an inactive placeholder
    ''' and log "Create". Inactive row: overwrite its created time, amounts and expiry and log
    ''' "Recreate". Active row: throw. In both success paths the returned object is inactive with
    ''' IsVariable False, so the fixed-value ActivateGiftCard overload is the one that applies next.
    ''' </summary>
    Public Shared Function CreateGiftCard(scConnection As SqlConnection, strCode As String, decAmount As Decimal, strSiteName As String, dExpiry As Nullable(Of Date)) As RemoteGiftCard
        ' Captured once so the inserted Created value and the returned object's Created match.
        Dim dNow As Date = Date.Now

        Dim strSQL As String = "SELECT [GiftCardID], [Active] FROM [GiftCard] WHERE [Code] = @Code;"
        Dim blnExists As Boolean, intGiftCardID As Integer, blnActive As Boolean

        ' Does the gift card already exist?
        Using cmdCommand As New SqlCommand(strSQL, scConnection)
            ' Load values for each parameter
            cmdCommand.CommandTimeout = 5
            cmdCommand.Parameters.Add("@Code", SqlDbType.VarChar).Value = strCode

            ' Execute the command
            Using drReader As SqlDataReader = cmdCommand.ExecuteReader()
                Try
                    ' Read scalar fields
                    If drReader.Read() Then
                        blnExists = True
                        ' drReader(0) returns Object; assigning it to Integer and Boolean compiles
                        ' only because these implicit conversions are allowed with Option Strict
                        ' off.
                        intGiftCardID = drReader(0)
                        blnActive = drReader(1)
                    Else
                        blnExists = False
                    End If
                Finally
                    ' Explicitly Close DataReader.
                    drReader.Close()
                End Try
            End Using
        End Using

        If blnExists AndAlso (Not blnActive) Then
            ' Card exists as a placeholder (only). We need to re-create it:
            Dim pcsGiftCard As RemoteGiftCard = LoadGiftCardByID(scConnection, intGiftCardID)
            pcsGiftCard.Created = Date.Now
            pcsGiftCard.CurrentValue = decAmount
            pcsGiftCard.InitialValue = decAmount
            pcsGiftCard.IsVariable = False
            pcsGiftCard.Expiry = dExpiry

            Using stTransaction As SqlTransaction = scConnection.BeginTransaction()
                ' Active and Activated are left unchanged, so the card stays inactive until
                ' ActivateGiftCard runs. The Active = 0 condition leaves a card that was activated
                ' since the check above untouched, and it is then rejected as active.
                strSQL = "UPDATE [GiftCard] SET [Created] = @Now, [InitialValue] = @Value, [CurrentValue] = @Value, [Expiry] = @Expiry WHERE [GiftCardID] = @GiftCardID AND [Active] = 0"
                Using cmdCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                    ' Load values for each parameter
                    cmdCommand.CommandTimeout = 5
                    cmdCommand.Parameters.Add("@Now", SqlDbType.DateTime2).Value = pcsGiftCard.Created
                    ' The same @Value feeds both InitialValue and CurrentValue, so a recreated
                    ' card's balance equals its face value.
                    cmdCommand.Parameters.Add("@Value", SqlDbType.Decimal).Value = pcsGiftCard.CurrentValue
                    cmdCommand.Parameters.Add("@GiftCardID", SqlDbType.Int).Value = intGiftCardID
                    ' A date passes through unchanged; an empty Nullable becomes DBNull, so Expiry
                    ' is written as NULL.
                    cmdCommand.Parameters.Add("@Expiry", SqlDbType.DateTime).Value = If(dExpiry.HasValue, dExpiry.GetValueOrDefault, DBNull.Value)

                    ' Execute the command
                    If cmdCommand.ExecuteNonQuery() = 0 Then
                        ' Throwing here exits the Using without Commit, so disposing the
                        ' transaction rolls it back.
                        Throw New ApplicationException("Gift card already exists, and is active.")
                    End If
                End Using

                ' Log
                RecordLog(scConnection, stTransaction, pcsGiftCard.GiftCardID, "Recreate", Nothing, Nothing, pcsGiftCard.CurrentValue, strSiteName)

                stTransaction.Commit()
            End Using

            Return pcsGiftCard
        ElseIf Not blnExists Then
            ' Card does not exist. Create a placeholder:

            Using stTransaction As SqlTransaction = scConnection.BeginTransaction()
                ' Activated NULL and Active 0 make the new row load as inactive. SCOPE_IDENTITY
                ' returns the key generated by this insert, and the assignment below narrows it to
                ' Integer.
                strSQL = "INSERT INTO [GiftCard] ([Code], [Created], [Activated], [InitialValue], [CurrentValue], [Active], [Expiry]) VALUES (@Code, @Created, NULL, @Value, @Value, 0, @Expiry); SELECT SCOPE_IDENTITY();"
                Using cmdCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                    ' Load values for each parameter
                    cmdCommand.CommandTimeout = 5
                    cmdCommand.Parameters.Add("@Code", SqlDbType.VarChar).Value = strCode
                    cmdCommand.Parameters.Add("@Created", SqlDbType.DateTime2).Value = dNow
                    cmdCommand.Parameters.Add("@Value", SqlDbType.Decimal).Value = decAmount
                    cmdCommand.Parameters.Add("@Expiry", SqlDbType.DateTime).Value = If(dExpiry.HasValue, dExpiry.GetValueOrDefault, DBNull.Value)

                    ' Execute the command
                    intGiftCardID = cmdCommand.ExecuteScalar()
                End Using

                ' Return object
                Dim pcsGiftCard As RemoteGiftCard = New RemoteGiftCard()
                ' Built from the inputs rather than reloaded; these values match what the INSERT
                ' wrote.
                pcsGiftCard.GiftCardID = intGiftCardID
                pcsGiftCard.Code = strCode
                pcsGiftCard.Created = dNow
                pcsGiftCard.Active = False
                pcsGiftCard.IsVariable = False
                pcsGiftCard.InitialValue = decAmount
                pcsGiftCard.CurrentValue = decAmount
                pcsGiftCard.Expiry = dExpiry

                ' Log
                RecordLog(scConnection, stTransaction, pcsGiftCard.GiftCardID, "Create", Nothing, Nothing, pcsGiftCard.CurrentValue, strSiteName)
                ' Commit covers both the insert and its "Create" log row, so a failed log insert
                ' leaves no placeholder behind.
                stTransaction.Commit()

                Return pcsGiftCard
            End Using
        Else
            ' Card exists and is registered as active. This is NOT good:
            Throw New ApplicationException("Gift card already exists, and is active.")
        End If
    End Function

    ''' <summary>
    ''' Activates a fixed-value card. It rejects the card early using the in-memory flags, then
    ''' re-checks the row inside a RepeatableRead transaction. The update sets Active, stamps
    ''' Activated with the server's GETDATE() and resets CurrentValue to InitialValue. OUTPUT
    ''' returns the stamp and the balance, so the object matches the row.
    ''' </summary>
    Public Sub ActivateGiftCard(scConnection As SqlConnection, strSiteName As String)
        If Me.Active Then
            Throw New ApplicationException("Gift card is already active.")
        ElseIf Me.IsVariable Then
            Throw New ApplicationException("Gift card requires an amount to be specified when activating.")
        End If

        Dim strSQL As String
        ' RepeatableRead holds the locks taken by the check SELECT until commit, so other
        ' transactions cannot change that row between the check and the UPDATE.
        Using stTransaction As SqlTransaction = scConnection.BeginTransaction(IsolationLevel.RepeatableRead)
            Try
                ' Check that another thread hasn't beaten us to the punch: 
                strSQL = "SELECT [Active], [InitialValue] FROM [GiftCard] WHERE [GiftCardID] = @GiftCardID"
                ' Process the query
                Using cmdCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                    ' Load values for each parameter
                    cmdCommand.CommandTimeout = 5
                    cmdCommand.Parameters.Add("@GiftCardID", SqlDbType.Int).Value = Me.GiftCardID
                    ' Execute the command

                    Using drReader As SqlDataReader = cmdCommand.ExecuteReader()
                        Try
                            ' Read scalar fields
                            If Not drReader.Read() Then
                                ' Should not happen:
                                Throw New ApplicationException("Gift card not found.")
                            ElseIf drReader.GetBoolean(0) Then
                                ' Already active - skip.
                                Throw New ApplicationException("Gift card is already active.")
                            ElseIf drReader.IsDBNull(1) Then
                                ' Value-dependent card, value must be used.
                                Throw New ApplicationException("Gift card requires an amount to be specified when activating.")
                            End If
                        Finally
                            ' Explicitly Close DataReader.
                            drReader.Close()
                        End Try
                    End Using
                End Using

                ' OK - Update the record:
                strSQL = "UPDATE [GiftCard] SET [Activated] = GETDATE(), [Active] = 1, [CurrentValue] = [InitialValue] " _
                        & "OUTPUT INSERTED.[Activated], INSERTED.[CurrentValue] " _
                        & "WHERE [GiftCardID] = @GiftCardID AND [Active] = 0"

                ' Process the query
                Using cmdCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                    ' Load values for each parameter
                    cmdCommand.CommandTimeout = 5
                    cmdCommand.Parameters.Add("@GiftCardID", SqlDbType.Int).Value = Me.GiftCardID

                    ' Execute the command
                    Using drReader As SqlDataReader = cmdCommand.ExecuteReader()
                        ' If the row became active anyway, the Active = 0 condition matches
                        ' nothing, OUTPUT yields no row, and the throw below rolls the activation
                        ' back.
                        Try
                            ' Read scalar fields
                            If Not drReader.Read() Then
                                ' Should not happen:
                                Throw New ApplicationException("Failed to activate card. Card ID not found.")
                            End If

                            ' Ordinals follow the OUTPUT list: 0 is Activated and 1 is
                            ' CurrentValue. InitialValue takes the same figure because the UPDATE
                            ' has just copied it into CurrentValue.
                            Me.Activated = drReader.GetDateTime(0)
                            Me.Active = True
                            Me.InitialValue = drReader.GetDecimal(1)
                            Me.CurrentValue = drReader.GetDecimal(1)
                        Finally
                            ' Explicitly Close DataReader.
                            drReader.Close()
                        End Try
                    End Using
                End Using

                ' Log
                RecordLog(scConnection, stTransaction, Me.GiftCardID, "Activate", Nothing, Nothing, Me.CurrentValue, strSiteName)

                stTransaction.Commit()
            Catch
                ' Undoes the check, the update and the log row together, then rethrows the
                ' original exception unchanged.
                stTransaction.Rollback()
                Throw
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Activates a variable card. It mirrors the overload above, but the check rejects rows with a
    ''' non-NULL InitialValue, and the UPDATE writes decValue into both amounts. After this, a
    ''' reload from the database shows IsVariable False. The log records decValue as the amount
    ''' added.
    ''' </summary>
    Public Sub ActivateGiftCard(scConnection As SqlConnection, decValue As Decimal, strSiteName As String)
        If Me.Active Then
            Throw New ApplicationException("Gift card is already active.")
        ElseIf Not Me.IsVariable Then
            Throw New ApplicationException("Gift card is a fixed value. An amount cannot be specified when activating.")
        End If

        Dim strSQL As String
        Using stTransaction As SqlTransaction = scConnection.BeginTransaction(IsolationLevel.RepeatableRead)
            Try
                ' Check that another thread hasn't beaten us to the punch: 
                strSQL = "SELECT [Active], [InitialValue] FROM [GiftCard] WHERE [GiftCardID] = @GiftCardID"
                ' Process the query
                Using cmdCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                    ' Load values for each parameter
                    cmdCommand.CommandTimeout = 5
                    cmdCommand.Parameters.Add("@GiftCardID", SqlDbType.Int).Value = Me.GiftCardID
                    ' Execute the command

                    Using drReader As SqlDataReader = cmdCommand.ExecuteReader()
                        Try
                            ' Read scalar fields
                            If Not drReader.Read() Then
                                ' Should not happen:
                                Throw New ApplicationException("Gift card not found.")
                            ElseIf drReader.GetBoolean(0) Then
                                ' Already active - skip.
                                Throw New ApplicationException("Gift card is already active.")
                            ElseIf Not drReader.IsDBNull(1) Then
                                ' Fixed value card, value may not be specified.
                                Throw New ApplicationException("Gift card is a fixed value. An amount cannot be specified when activating.")
                            End If
                        Finally
                            ' Explicitly Close DataReader.
                            drReader.Close()
                        End Try
                    End Using
                End Using

                ' Writing InitialValue here fixes the card's face value at the activation amount,
                ' e.g. decValue 40 sets InitialValue 40 and CurrentValue 40.
                strSQL = "UPDATE [GiftCard] SET [Activated] = GETDATE(), [Active] = 1, [CurrentValue] = @Value, [InitialValue] = @Value " _
                        & "OUTPUT INSERTED.[Activated] " _
                        & "WHERE [GiftCardID] = @GiftCardID AND [Active] = 0"

                ' Process the query
                Using cmdCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                    ' Load values for each parameter
                    cmdCommand.CommandTimeout = 5
                    cmdCommand.Parameters.Add("@GiftCardID", SqlDbType.Int).Value = Me.GiftCardID
                    cmdCommand.Parameters.Add("@Value", SqlDbType.Decimal).Value = decValue

                    ' Execute the command
                    Using drReader As SqlDataReader = cmdCommand.ExecuteReader()
                        Try
                            ' Read scalar fields
                            If Not drReader.Read() Then
                                ' Should not happen:
                                Throw New ApplicationException("Failed to activate card. Card ID not found.")
                            End If

                            ' OUTPUT returns only Activated; the amounts come from decValue
                            ' because the UPDATE wrote exactly that value.
                            Me.Activated = drReader.GetDateTime(0)
                            Me.Active = True
                            Me.InitialValue = decValue
                            Me.CurrentValue = decValue
                        Finally
                            ' Explicitly Close DataReader.
                            drReader.Close()
                        End Try
                    End Using
                End Using

                ' Log
                RecordLog(scConnection, stTransaction, Me.GiftCardID, "Activate", decValue, Nothing, Me.CurrentValue, strSiteName)

                stTransaction.Commit()
            Catch
                stTransaction.Rollback()
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The in-memory checks reject an inactive card or a shortfall the object already knows about.
    ''' The deciding check comes after the UPDATE and uses the balance the database returns.
    ''' </summary>
    Public Sub DeductValueFromCard(scConnection As SqlConnection, decAmount As Decimal, strSiteName As String)
        If Not Me.Active Then
            Throw New ApplicationException("Gift card has not been activated.")
        ElseIf Me.CurrentValue < decAmount Then
            Throw New ApplicationException("Insufficient funds available on card.")
        End If

        Dim strSQL As String
        Using stTransaction As SqlTransaction = scConnection.BeginTransaction(IsolationLevel.RepeatableRead)
            Try
                ' The subtraction is relative to the stored balance rather than the object's copy.
                ' Example: the object holds 20, another site has already taken 15 leaving 5, and a
                ' deduction of 10 outputs -5. The check below then throws and the rollback
                ' restores 5.
                strSQL = "UPDATE [GiftCard] SET [CurrentValue] = [CurrentValue] - @Amount " _
                        & "OUTPUT INSERTED.[CurrentValue] " _
                        & "WHERE [GiftCardID] = @GiftCardID"

                ' Process the query
                Using cmdCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                    ' Load values for each parameter
                    cmdCommand.CommandTimeout = 5
                    cmdCommand.Parameters.Add("@GiftCardID", SqlDbType.Int).Value = Me.GiftCardID
                    cmdCommand.Parameters.Add("@Amount", SqlDbType.Decimal).Value = decAmount

                    ' Execute the command
                    Using drReader As SqlDataReader = cmdCommand.ExecuteReader()
                        Try
                            ' Read scalar fields
                            If Not drReader.Read() Then
                                ' Should not happen:
                                Throw New ApplicationException("Failed to deduct value from card. Card ID not found.")
                            End If

                            ' The object takes the post-update balance before the sign check, so
                            ' the check below judges the database's figure rather than the earlier
                            ' in-memory one.
                            Me.CurrentValue = drReader.GetDecimal(0)
                        Finally
                            ' Explicitly Close DataReader.
                            drReader.Close()
                        End Try
                    End Using
                End Using

                ' Another thread may have beaten us to it:
                If Me.CurrentValue < 0.0@ Then
                    ' Throwing inside the Try sends control to the Catch, which rolls back the
                    ' subtraction along with everything else in the transaction.
                    Throw New ApplicationException("Insufficient funds available on card.")
                End If

                ' Log
                RecordLog(scConnection, stTransaction, Me.GiftCardID, "DeductValue", Nothing, decAmount, Me.CurrentValue, strSiteName)

                stTransaction.Commit()
            Catch
                stTransaction.Rollback()
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Raises the balance with one relative UPDATE, so two concurrent additions both land.
    ''' decAmount is applied as given, and the new balance comes back through OUTPUT.
    ''' </summary>
    Public Sub AddValueToCard(scConnection As SqlConnection, decAmount As Decimal, strSiteName As String)
        If Not Me.Active Then
            Throw New ApplicationException("Gift card has not been activated.")
        End If

        Dim strSQL As String
        Using stTransaction As SqlTransaction = scConnection.BeginTransaction(IsolationLevel.RepeatableRead)
            Try
                strSQL = "UPDATE [GiftCard] SET [CurrentValue] = [CurrentValue] + @Amount " _
                        & "OUTPUT INSERTED.[CurrentValue] " _
                        & "WHERE [GiftCardID] = @GiftCardID"

                ' Process the query
                Using cmdCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                    ' Load values for each parameter
                    cmdCommand.CommandTimeout = 5
                    cmdCommand.Parameters.Add("@GiftCardID", SqlDbType.Int).Value = Me.GiftCardID
                    cmdCommand.Parameters.Add("@Amount", SqlDbType.Decimal).Value = decAmount
                    cmdCommand.Parameters.Add("@CurrentValue", SqlDbType.Decimal).Direction = ParameterDirection.Output

                    ' Execute the command
                    Using drReader As SqlDataReader = cmdCommand.ExecuteReader()
                        Try
                            ' Read scalar fields
                            If Not drReader.Read() Then
                                ' Should not happen:
                                Throw New ApplicationException("Failed to add value to card. Card ID not found.")
                            End If

                            ' Ordinal 0 is the OUTPUT column, the balance after the addition.
                            Me.CurrentValue = drReader.GetDecimal(0)
                        Finally
                            ' Explicitly Close DataReader.
                            drReader.Close()
                        End Try
                    End Using
                End Using

                ' Log
                RecordLog(scConnection, stTransaction, Me.GiftCardID, "AddValue", decAmount, Nothing, Me.CurrentValue, strSiteName)

                stTransaction.Commit()
            Catch
                stTransaction.Rollback()
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Writes Expiry directly, with no transaction and no log row. The object's Expiry changes only
    ''' after the UPDATE reports a matched row, so a missing card throws and leaves the object
    ''' unchanged.
    ''' </summary>
    Public Sub SetExpiry(scConnection As SqlConnection, dExpiry As Nullable(Of Date))
        Dim strSQL As String
        strSQL = "UPDATE [GiftCard] SET [Expiry] = @Expiry " _
                 & "WHERE [GiftCardID] = @GiftCardID"

        ' Process the query
        Using cmdCommand As New SqlCommand(strSQL, scConnection)
            ' Load values for each parameter
            cmdCommand.CommandTimeout = 5
            cmdCommand.Parameters.Add("@GiftCardID", SqlDbType.Int).Value = Me.GiftCardID
            ' An empty Nullable becomes DBNull, which clears the expiry.
            cmdCommand.Parameters.Add("@Expiry", SqlDbType.DateTime).Value = If(dExpiry.HasValue, dExpiry.GetValueOrDefault, DBNull.Value)

            ' Execute the command
            Dim intRowCount As Integer = cmdCommand.ExecuteNonQuery()

            If intRowCount = 0 Then
                Throw New ApplicationException("Failed to add value to card. Card ID not found.")
            Else
                Me.Expiry = dExpiry
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Appends one GiftCardLog row inside the caller's transaction, so it commits or rolls back
    ''' with the change it describes. Across the calls in this class, at most one of AmountAdded and
    ''' AmountDeducted is given: neither for Create, Recreate and fixed activation. Each empty
    ''' Nullable is stored as NULL. NewBalance is the balance after the change.
    ''' </summary>
    Private Shared Sub RecordLog(scConnection As SqlConnection, stTransaction As SqlTransaction, intGiftCardID As Integer, strOperation As String, decAmountAdded As Nullable(Of Decimal), decAmountDeducted As Nullable(Of Decimal), decNewBalance As Decimal, strSiteName As String)
        ' The key is generated on the client, so the insert needs no identity read-back.
        Dim idLogID As Guid = Guid.NewGuid()

        Dim strSQL As String = "INSERT INTO [GiftCardLog] ([GiftCardLogID], [GiftCardID], [Operation], [AmountAdded], [AmountDeducted], [NewBalance], [SiteName]) " _
            & "VALUES (@GiftCardLogID, @GiftCardID, @Operation, @AmountAdded, @AmountDeducted, @NewBalance, @SiteName)"
        Using cmdCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            cmdCommand.Parameters.Add("@GiftCardLogID", SqlDbType.UniqueIdentifier).Value = idLogID
            cmdCommand.Parameters.Add("@GiftCardID", SqlDbType.Int).Value = intGiftCardID
            cmdCommand.Parameters.Add("@Operation", SqlDbType.VarChar).Value = strOperation
            If decAmountAdded.HasValue Then
                cmdCommand.Parameters.Add("@AmountAdded", SqlDbType.Decimal).Value = decAmountAdded.Value
            Else
                cmdCommand.Parameters.Add("@AmountAdded", SqlDbType.Decimal).Value = DBNull.Value
            End If
            If decAmountDeducted.HasValue Then
                cmdCommand.Parameters.Add("@AmountDeducted", SqlDbType.Decimal).Value = decAmountDeducted.Value
            Else
                cmdCommand.Parameters.Add("@AmountDeducted", SqlDbType.Decimal).Value = DBNull.Value
            End If
            cmdCommand.Parameters.Add("@NewBalance", SqlDbType.Decimal).Value = decNewBalance
            cmdCommand.Parameters.Add("@SiteName", SqlDbType.NVarChar).Value = strSiteName

            ' Any failure here propagates to the caller, whose Catch rolls back or whose Using
            ' disposes the uncommitted transaction, so the logged change is undone with it.
            cmdCommand.ExecuteNonQuery()
        End Using
    End Sub
End Class
