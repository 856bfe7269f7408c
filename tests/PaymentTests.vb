Imports System.IO

''' <summary>
''' Tests payments and their output: display text, receipts, receipt files, journal and log. They
''' also cover checks that fail before sending, the request number and a port that cannot be opened.
''' </summary>
Public Class PaymentTests
    <Fact>
    Public Sub Payment_gives_display_receipts_journal_and_log()
        Using t As New Terminal()
            Assert.Equal(TerminalProtocol.EPS42_States.TRANSACTION_SUCCESSFUL, t.Run(Function() TerminalProtocol.EPS42_SendPayment(1250)))
            ' 1250 cents are shown as 12,50.
            Assert.Equal("TRANSAKTION ERFOLGREICH" & vbNewLine & "B-K  EUR   12,50", t.Display)
            For Each receipt In {t.Merchant, t.Customer}
                Assert.Contains("B E Z A H L T         EUR   12,50", receipt)
                Assert.Contains("Maestro  PAN ****0815   12/28 D01", receipt)
            Next
            ' The receipt files hold exactly the text delivered to the caller.
            Assert.Equal(t.Merchant, t.Files("Receipts", "*_merchant.txt"))
            Assert.Equal(t.Customer, t.Files("Receipts", "*_customer.txt"))
            Assert.Contains("Betrag EUR     12,50", t.Files("EJournal"))
            ' The logged request carries the amount as eight digits, 1250 as 00001250.
            Assert.Matches("\[SND\] .* A11U00001250", t.Files("EPS42Log"))
            Assert.Matches("\[RCV\] .* P  029001234", t.Files("EPS42Log"))
        End Using
    End Sub

    <Fact>
    Public Sub Invalid_payments_return_their_error_and_send_nothing()
        Using t As New Terminal()
            Assert.Equal(-9, TerminalProtocol.EPS42_SendPayment(0))
            ' A reference number of 103 characters gives -8.
            Assert.Equal(-8, TerminalProtocol.EPS42_SendPayment_RefNr(100, New String("x"c, 103)))
            Assert.Empty(t.Sent())
        End Using
    End Sub

    <Fact>
    Public Sub Payment_MFKZ_puts_the_account_into_the_request()
        Using t As New Terminal()
            t.Run(Function() TerminalProtocol.EPS42_SendPayment_MFKZ(100, 7))
            t.Run(Function() TerminalProtocol.EPS42_SendPayment_MFKZ(100, 100))
            ' Sent strips the log prefix. From the request's 14th character on, account 7 yields
            ' "0007" and 100 yields "0001".
            Assert.Equal({"0007099000000", "0001099000000"}, t.Sent().Select(Function(r) Mid(r, 14)))
        End Using
    End Sub

    <Fact>
    Public Sub Request_number_counts_0_to_9_and_wraps()
        Using t As New Terminal()
            ' Resetting the shared counter makes the sequence start at 0.
            TerminalProtocol.Auto_ReqNumber = 0
            For i As Integer = 1 To 11
                Assert.Equal(0, TerminalProtocol.EPS42_SendPayment(100))
            Next
            ' The 13th character of each of the 11 requests reads 0 to 9 and then 0 again.
            Assert.Equal("01234567890", String.Join("", t.Sent().Select(Function(r) Mid(r, 13, 1))))
        End Using
    End Sub

    <Fact>
    Public Sub Init_logs_a_port_that_cannot_be_opened()
        ' No Terminal is used here, so the folder is created and deleted by the test itself.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Assert.Equal(-1, TerminalProtocol.EPS42_Init(0, 9600, folder))
        ' The log is written even though Init returns -1.
        Assert.Contains("Error while opening port: " & Eps48Driver.ErrorState(-1), File.ReadAllText(Directory.GetFiles(Path.Combine(folder, "EPS42Log"))(0)))
        Directory.Delete(folder, True)
    End Sub
End Class
