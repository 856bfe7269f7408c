''' <summary>
''' Tests for refunds, referrals, card data, daily closings and repeated results. Each test runs
''' through a Terminal, which initialises TerminalProtocol in a temporary folder and polls it on its
''' own thread; Run sends one request and returns the final state, after which the display and both
''' receipts can be checked. Shared state carries over from one request to the next, so the closing
''' tests first run a closing to clear earlier totals, then book transactions and compare the next
''' closing's sums.
''' </summary>
Public Class CreditTests
    Public Shared Function Dcc(ByVal amount As Integer) As String
        ' Right keeps the last eight characters of the zero-padded amount, so 1250 gives
        ' "00001250". An amount over eight digits loses its leading digits, so 123456789 gives
        ' "23456789".
        Return "E11U" & Right("0000000" & amount, 8) & "00001099000000"
    End Function

    <Fact>
    Public Sub Refund_prints_GUTSCHRIFT_and_leaves_the_card_data()
        Using t As New Terminal()
            ' 2000 cents appear on the merchant copy as 20,00.
            Assert.Equal(TerminalProtocol.EPS42_States.TRANSACTION_SUCCESSFUL, t.Run(Function() TerminalProtocol.EPS42_Refund(2000)))
            Assert.Contains("GUTSCHRIFT", t.Merchant)
            Assert.Contains("BETRAG               EUR    20,00", t.Merchant)
            Assert.Contains("Unterschrift:", t.Customer)
            ' The signature line is printed on the customer copy only.
            Assert.DoesNotContain("Unterschrift:", t.Merchant)
            Dim code As String = "", description As String = "", text As String = "", signature As Integer
            Assert.Equal(0, TerminalProtocol.EPS42_GetCardData(code, description, text, signature))
            ' The text is compared exactly, trailing spaces included, unlike the debit case below.
            Assert.Equal({"C01", "Mastercard", "Mastercard          ", "2"}, {code, description, text, CStr(signature)})
        End Using
    End Sub

    <Fact>
    Public Sub Card_data_of_a_debit_payment_and_Nothing_arguments()
        Using t As New Terminal()
            t.Run(Function() TerminalProtocol.EPS42_SendPayment(500))
            ' Signature starts at -1, so the "0" asserted below proves the call wrote it.
            Dim code As String = "", description As String = "", text As String = "", signature As Integer = -1
            Assert.Equal(0, TerminalProtocol.EPS42_GetCardData(code, description, text, signature))
            Assert.Equal({"D01", "Maestro", "Maestro", "0"}, {code, description, text, CStr(signature)})
            ' A Nothing argument returns -10, which ErrorState names as "argument is Nothing".
            Assert.Equal(-10, TerminalProtocol.EPS42_GetCardData(code, Nothing, text, signature))
            ' The literals are passed ByRef as temporary copies. Only the Nothing amount causes
            ' the -10.
            Assert.Equal(-10, TerminalProtocol.EPS42_GetReversalData("", "", "", "", Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub Refund_and_referral_check_amount_and_approval_code()
        Using t As New Terminal()
            ' An approval code of five characters is rejected with -8, while "ABC123" (six
            ' characters) is accepted in the other tests.
            Assert.Equal(-8, TerminalProtocol.EPS42_Referral(100, "ABC12"))
            Assert.Equal(-9, TerminalProtocol.EPS42_Referral(0, "ABC123"))
            Assert.Equal(-9, TerminalProtocol.EPS42_Refund(0))
            ' No [SND] line reached the log, so both checks happen before anything is sent.
            Assert.Empty(t.Sent())
        End Using
    End Sub

    <Fact>
    Public Sub Debit_closing_counts_sales_less_reversals_on_the_merchant_copy()
        Using t As New Terminal()
            ' Running a closing first clears any totals left over, so the second closing counts
            ' only the transactions below.
            t.Run(Function() TerminalProtocol.EPS42_EndOfDay_Debit())
            t.Run(Function() TerminalProtocol.EPS42_SendPayment(1000))
            t.Run(Function() TerminalProtocol.EPS42_SendPayment(500))
            ' Reverses the 500-cent payment with its own reversal data.
            t.ReverseLast()
            Assert.Equal(TerminalProtocol.EPS42_States.TRANSACTION_SUCCESSFUL, t.Run(Function() TerminalProtocol.EPS42_EndOfDay_Debit()))
            ' 1000 + 500 - 500 cents = 10,00.
            Assert.Equal("TRANSAKTION ERFOLGREICH" & vbNewLine & "EUR        10,00", t.Display)
            Assert.Contains("KASSENABSCHLUSS", t.Merchant)
            ' Two sales less one reversal give a count of 1.
            Assert.Contains("Anz.  1", t.Merchant)
            Assert.Equal("", t.Customer)
        End Using
    End Sub

    <Fact>
    Public Sub Credit_closing_reports_each_brand_used()
        Using t As New Terminal()
            ' Clears earlier totals, as in the debit closing test.
            t.Run(Function() TerminalProtocol.EPS42_EndOfDay_Credit())
            t.Run(Function() TerminalProtocol.EPS42_Referral(3000, "ABC123"))
            t.Run(Function() TerminalProtocol.EPS42_Refund(5000))
            t.Run(Function() TerminalProtocol.EPS42_SendMessage(Dcc(1250)))
            t.Run(Function() TerminalProtocol.EPS42_SendMessage(Dcc(1000)))
            ' The amount is given explicitly because the reversal must match the 1000-cent DCC
            ' payment.
            t.ReverseLast("00001000")
            Assert.Equal(TerminalProtocol.EPS42_States.TRANSACTION_SUCCESSFUL, t.Run(Function() TerminalProtocol.EPS42_EndOfDay_Credit()))
            Assert.Equal("TRANSAKTION ERFOLGREICH" & vbNewLine & "KASSENABSCHLUSS ", t.Display)
            Assert.Contains("KASSENABSCHLUSS", t.Merchant)
            Dim visa As Integer = t.Merchant.IndexOf("Visa Credit")
            ' The merchant copy is split at "Visa Credit"; this works only because the Mastercard
            ' section is printed first.
            Dim mastercard As String = t.Merchant.Substring(0, visa)
            Assert.Contains("0001              EUR       30,00", mastercard)
            Assert.Contains("0001              EUR       50,00", mastercard)
            ' Net 30,00 - 50,00 = -20,00 from the referral and the refund.
            Assert.Contains("EUR -       20,00", mastercard)
            Dim visaPart As String = t.Merchant.Substring(visa)
            Assert.Contains("0002              EUR       22,50", visaPart)
            Assert.Contains("0001              EUR       10,00", visaPart)
            ' Two DCC payments, 12,50 + 10,00 = 22,50, less the reversed 10,00, give +12,50.
            Assert.Contains("EUR +       12,50", visaPart)
            t.Run(Function() TerminalProtocol.EPS42_EndOfDay_Credit())
            Assert.StartsWith("KASSENABSCHLUSS", t.Merchant)
            ' A closing right after a closing lists no brand, because the totals were cleared.
            Assert.DoesNotContain("Mastercard", t.Merchant)
        End Using
    End Sub

    <Fact>
    Public Sub Repeat_gives_the_last_result()
        Using t As New Terminal()
            t.Run(Function() TerminalProtocol.EPS42_SendPayment(700))
            Assert.Equal(TerminalProtocol.EPS42_States.TRANSACTION_SUCCESSFUL, t.Run(Function() TerminalProtocol.EPS42_RepeatLastResult()))
            Assert.Equal("ERGEBNISABFRAGE:" & vbNewLine & "Letztes Ergebnis positiv!" & vbNewLine & "(B-K  EUR    7,00)", t.Display)
            Assert.Contains("DUPLIKAT", t.Merchant)
            Assert.Contains("DUPLIKAT", t.Customer)
            ' The duplicate repeats the 700-cent payment as 7,00.
            Assert.Contains("B E Z A H L T         EUR    7,00", t.Customer)
            ' A request the terminal answers negatively, so the next repeat reports a negative
            ' last result.
            t.Run(Function() TerminalProtocol.EPS42_SendMessage("X000"))
            t.Run(Function() TerminalProtocol.EPS42_RepeatLastResult())
            Assert.Equal("ERGEBNISABFRAGE:" & vbNewLine & "Letztes Ergebnis negativ!" & vbNewLine & "(FUNKTION UNBEK.)", t.Display)
        End Using
    End Sub
End Class
