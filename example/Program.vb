Imports System.Threading

''' <summary>
''' Makes one card payment as a point-of-sale program would: opens the terminal, polls it on a
''' background thread, sends the amount in cents given on the command line and prints the answer.
''' </summary>
Module Program
    Dim ChangedResponse As Integer
    Dim EPS48State As Short
    Dim EPS42State As Integer
    Dim display_text As String = ""
    Dim customer_receipt As String = ""
    Dim merchant_receipt As String = ""
    Dim origresponse As String = ""

    Function Main(ByVal args() As String) As Integer
        Dim ret_val As Integer

        If args.Length <> 1 Then
            Console.WriteLine("usage: example AMOUNT_IN_CENTS")
            Return 2
        End If

        ret_val = TerminalProtocol.EPS42_Init(1, 9600, "eps42data")
        If ret_val <> 0 Then
            Console.WriteLine("EPS42_Init: " & Eps48Driver.ErrorState(ret_val))
            Return 1
        End If

        Dim poll As New Thread(Sub() TerminalProtocol.EPS42_WaitForResponses(ChangedResponse, EPS48State, EPS42State, display_text, customer_receipt, merchant_receipt, origresponse))
        poll.IsBackground = True
        poll.Start()

        ret_val = TerminalProtocol.EPS42_SendPayment(CInt(args(0)))
        If ret_val = 0 Then
            ' Waits up to 70 s, past the library's own 62 s timeout, for a final state.
            For waited As Integer = 0 To 700
                If EPS42State = TerminalProtocol.EPS42_States.TRANSACTION_SUCCESSFUL OrElse
                    EPS42State = TerminalProtocol.EPS42_States.TRANSACTION_ABORTED OrElse
                    EPS42State = TerminalProtocol.EPS42_States.TRANSACTION_TIMEOUT Then
                    Exit For
                End If
                Thread.Sleep(100)
            Next
            ' The journal message follows the final answer.
            Thread.Sleep(1000)
            Console.WriteLine(display_text)
            Console.WriteLine("State: " & CType(EPS42State, TerminalProtocol.EPS42_States).ToString())
            Console.WriteLine()
            Console.WriteLine(merchant_receipt)
            Console.WriteLine(customer_receipt)
        Else
            Console.WriteLine("EPS42_SendPayment: " & Eps48Driver.ErrorState(ret_val))
        End If

        TerminalProtocol.EPS42_Close()
        Return If(ret_val = 0, 0, 1)
    End Function
End Module
