''' <summary>
''' Tests the exchange-rate query receipt, DCC payments and loyalty card requests. Most tests go
''' through a Terminal. One test feeds records straight into Receipt and checks what
''' DCC_CreateReceipt returns.
''' </summary>
Public Class DccAndLoyaltyTests
    <Fact>
    Public Sub Exchange_rates_receipt_has_a_table_for_each_brand_with_every_rate()
        Using t As New Terminal()
            Assert.Equal(TerminalProtocol.EPS42_States.TRANSACTION_SUCCESSFUL, t.Run(Function() TerminalProtocol.EPS42_DCCExchangeRates()))
            Assert.Equal("KURSABFRAGE" & vbNewLine & "ABGESCHLOSSEN", t.Display)
            Assert.Contains("UMRECHNUNGSKURSE", t.Merchant)
            ' Each brand's table is headed by a blank 33-wide line, the "1 EUR =" line and another
            ' blank line.
            Dim table As String = vbCrLf & Space(33) & vbCrLf & "             1 EUR =             " & vbCrLf & Space(33) & vbCrLf
            ' The match starts partway into the brand's line: its 11 leading spaces, then
            ' "Mastercard" (10) and 12 spaces, make 33 characters.
            Assert.EndsWith("Mastercard" & Space(12) & table &
                            "US-Dollar            USD 1,083500" & vbCrLf &
                            "Pfund Sterling       GBP 0,852100" & vbCrLf &
                            "Schweizer Franken    CHF 0,941200" & vbCrLf &
                            "           Visa Credit           " & table &
                            "US-Dollar            USD 1,085600" & vbCrLf &
                            "Pfund Sterling       GBP 0,853000" & vbCrLf &
                            "Yen                  JPY 162,4100" & vbCrLf, t.Merchant)
        End Using
    End Sub

    <Fact>
    Public Sub Brands_with_the_same_rates_are_listed_above_one_table()
        ' Receipt is filled through r and reads the shared ReceiptType, so the type is set before
        ' the header record is added.
        Dim r As String = ""
        Receipt.ReceiptType = Receipt.ReceiptTypes.Haendler
        Receipt.SetReceipt("P  Q29001234 000007        20261214 120000  KURSABFRAGE      02", "", r)
        ' False means the receipt is not yet complete.
        Assert.False(Receipt.DCC_AddReceipt("V00Q001  Mastercard     20261214" & Space(38) & "01", r))
        Assert.False(Receipt.DCC_AddReceipt("V00Q10101US-Dollar           USD1,083500Yen                 JPY162,4100", r))
        Assert.False(Receipt.DCC_AddReceipt("V00Q002  Visa Credit    20261214" & Space(38) & "01", r))
        ' The fourth record returns True. Its rates equal those of the first rate record.
        Assert.True(Receipt.DCC_AddReceipt("V00Q10201US-Dollar           USD1,083500Yen                 JPY162,4100", r))
        ' Each rate line pads the name to 21 characters and puts a space before the value, for
        ' example 9 + 12 + 3 + 1 + 8 = 33 for the US-Dollar line.
        Assert.EndsWith("           Mastercard            " & vbCrLf &
                        "           Visa Credit           " & vbCrLf & Space(33) & vbCrLf &
                        "             1 EUR =             " & vbCrLf & Space(33) & vbCrLf &
                        "US-Dollar            USD 1,083500" & vbCrLf &
                        "Yen                  JPY 162,4100" & vbCrLf, Receipt.DCC_CreateReceipt())
    End Sub

    <Fact>
    Public Sub Dcc_payment_prints_the_foreign_amount_and_the_rate()
        Using t As New Terminal()
            ' A DCC payment of 1250 cents.
            Assert.Equal(TerminalProtocol.EPS42_States.TRANSACTION_SUCCESSFUL, t.Run(Function() TerminalProtocol.EPS42_SendMessage(CreditTests.Dcc(1250))))
            Assert.Equal("TRANSAKTION ERFOLGREICH" & vbNewLine & "Visa Credit     ", t.Display)
            ' 12,50 EUR × 1,0856 = 13,57 USD, which matches the Visa Credit USD rate in the
            ' exchange-rate table.
            Assert.Contains("Payment Amount:         USD 13,57", t.Customer)
            Assert.Contains("BETRAG                  USD 13,57", t.Merchant)
            ' The local amount, rate, markup and choice text appear on both copies.
            For Each receipt In {t.Merchant, t.Customer}
                Assert.Contains("Local Amount:       EUR     12,50", receipt)
                Assert.Contains("Exch. rate: 1 EUR = 1,0856000 USD", receipt)
                Assert.Contains("Markup included:            3,50%", receipt)
                Assert.Contains("I have been offered a choice of" & vbCrLf & "currencies and have chosen to", receipt)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Loyalty_query_returns_the_card_number_and_the_return_nothing()
        Using t As New Terminal()
            Assert.Equal(TerminalProtocol.EPS42_States.TRANSACTION_SUCCESSFUL, t.Run(Function() TerminalProtocol.EPS42_LoyaltyQuery()))
            Assert.Equal("TRANSAKTION ERFOLGREICH" & vbNewLine & "KUNDENKARTE     ", t.Display)
            ' The card number is delivered through Orig.
            Assert.Equal("9276001234567890", t.Orig)
            Assert.Equal(TerminalProtocol.EPS42_States.TRANSACTION_SUCCESSFUL, t.Run(Function() TerminalProtocol.EPS42_Loyalty_ReturnCard()))
            Assert.Equal("TRANSAKTION ERFOLGREICH" & vbNewLine & "KARTE ZURÜCK    ", t.Display)
            ' Returning the card leaves Orig empty.
            Assert.Equal("", t.Orig)
        End Using
    End Sub
End Class
