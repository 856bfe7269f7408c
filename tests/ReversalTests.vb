''' <summary>
''' Tests reversals: a debit payment reversed with its own reversal data, field checks that stop a
''' request before sending, a referral reversed with a reference to its receipt, and an unknown
''' receipt that ends aborted. Each test runs through a Terminal that polls the protocol on its own
''' thread.
''' </summary>
Public Class ReversalTests
    <Fact>
    Public Sub Debit_payment_is_reversed_with_its_reversal_data()
        Using t As New Terminal()
            t.Run(Function() TerminalProtocol.EPS42_SendPayment(1250))
            Dim tid As String = "", trxDate As String = "", trxTime As String = "", receiptNr As String = "", amount As String = ""
            Assert.Equal(0, TerminalProtocol.EPS42_GetReversalData(tid, trxDate, trxTime, receiptNr, amount))
            ' The date is today's date, and the amount is eight digits, 1250 as 00001250. The time
            ' and receipt number are only passed back.
            Assert.Equal({"29001234", Format(Now, "yyyyMMdd"), "00001250"}, {tid, trxDate, amount})
            Assert.Equal(TerminalProtocol.EPS42_States.TRANSACTION_SUCCESSFUL, t.Run(Function() TerminalProtocol.EPS42_Reversal(tid, trxDate, trxTime, receiptNr, amount)))
            Assert.Contains("S T O R N O           EUR   12,50", t.Merchant)
            Assert.Contains("S T O R N O           EUR   12,50", t.Customer)
            Assert.Contains("Unterschrift:", t.Customer)
            ' As with refunds, only the customer copy asks for a signature.
            Assert.DoesNotContain("Unterschrift:", t.Merchant)
        End Using
    End Sub

    <Fact>
    Public Sub Reversal_checks_its_fields_before_sending()
        Using t As New Terminal()
            ' A terminal ID of seven characters gives -8.
            Assert.Equal(-8, TerminalProtocol.EPS42_Reversal("2900123", "20261214", "120000", "000001", "00001250"))
            ' A non-digit in the terminal ID gives -9.
            Assert.Equal(-9, TerminalProtocol.EPS42_Reversal("290012x", "20261214", "120000", "000001", "00001250"))
            ' This date is rejected with -9.
            Assert.Equal(-9, TerminalProtocol.EPS42_Reversal("29001234", "19991231", "120000", "000001", "00001250"))
            Assert.Contains("Error in request: " & Eps48Driver.ErrorState(-8), t.Files("EPS42Log"))
            Assert.Contains("Error in request: " & Eps48Driver.ErrorState(-9), t.Files("EPS42Log"))
            ' Each failed check is logged as "Error in request:", but nothing is sent.
            Assert.Empty(t.Sent())
        End Using
    End Sub

    <Fact>
    Public Sub Referral_is_reversed_with_a_reference_to_its_receipt()
        Using t As New Terminal()
            Assert.Equal(TerminalProtocol.EPS42_States.TRANSACTION_SUCCESSFUL, t.Run(Function() TerminalProtocol.EPS42_Referral(3000, "ABC123")))
            Assert.Equal("TRANSAKTION ERFOLGREICH" & vbNewLine & "Mastercard      ", t.Display)
            Assert.Contains("KAUF", t.Merchant)
            Assert.Contains("Genehmigungsnummer:ABC123", t.Merchant)
            Assert.Contains("BETRAG               EUR    30,00", t.Merchant)
            Assert.Contains("Unterschrift:", t.Merchant)
            ' The referral's receipt number is read before the reversal runs, so the reversal
            ' receipt can be checked against it.
            Dim receiptNr As String = TerminalProtocol.Reversal_ReceiptNr
            ' The amount is passed explicitly to match the 3000-cent referral.
            Assert.Equal(TerminalProtocol.EPS42_States.TRANSACTION_SUCCESSFUL, t.ReverseLast("00003000"))
            Assert.Contains("STORNO", t.Merchant)
            Assert.Contains("Referenzbeleg Nr.:" & receiptNr, t.Merchant)
            Assert.Contains("Unterschrift:", t.Customer)
        End Using
    End Sub

    <Fact>
    Public Sub Reversal_of_an_unknown_receipt_is_aborted()
        Using t As New Terminal()
            ' Receipt number 999999 is not known, so the reversal is aborted.
            Assert.Equal(TerminalProtocol.EPS42_States.TRANSACTION_ABORTED, t.Run(Function() TerminalProtocol.EPS42_Reversal("29001234", "20261214", "120000", "999999", "00001250")))
            Assert.Equal("TRANSAKTION FEHLERHAFT" & vbNewLine & "BELEG UNBEKANNT ", t.Display)
            ' An aborted reversal prints no receipt.
            Assert.Equal("", t.Merchant & t.Customer)
        End Using
    End Sub
End Class
