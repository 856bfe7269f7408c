Imports System.IO
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Joins TerminalProtocol as a point-of-sale program does: EPS42_Init in a new temporary folder,
''' EPS42_WaitForResponses on its own thread, and EPS42_Close at the end.
''' </summary>
Public Class Terminal
    Implements IDisposable

    Public Changed As Integer
    Public State48 As Short
    Public State As Integer
    Public Display As String = ""
    Public Customer As String = ""
    Public Merchant As String = ""
    Public Orig As String = ""
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly Poll As Thread

    Public Sub New()
        Assert.Equal(0, TerminalProtocol.EPS42_Init(1, 9600, Folder))
        Poll = New Thread(Sub() TerminalProtocol.EPS42_WaitForResponses(Changed, State48, State, Display, Customer, Merchant, Orig))
        Poll.Start()
    End Sub

    ''' <summary>
    ''' Sends a request, waits for the transaction to start and to end, and returns the final state.
    ''' </summary>
    Public Function Run(ByVal send As Func(Of Integer)) As Integer
        Assert.Equal(0, send())
        WaitFor(Function() State = TerminalProtocol.EPS42_States.TRANSACTION_IN_PROGRESS)
        WaitFor(Function() State <> TerminalProtocol.EPS42_States.TRANSACTION_IN_PROGRESS)
        ' Journal messages and closing records may follow the final answer.
        Thread.Sleep(700)
        Return State
    End Function

    ''' <summary>
    ''' Reverses the last transaction with the values of EPS42_GetReversalData; amount replaces
    ''' theirs where the last answer left none.
    ''' </summary>
    Public Function ReverseLast(Optional ByVal amount As String = "") As Integer
        Dim tid As String = "", trxDate As String = "", trxTime As String = "", receiptNr As String = "", lastAmount As String = ""
        TerminalProtocol.EPS42_GetReversalData(tid, trxDate, trxTime, receiptNr, lastAmount)
        Return Run(Function() TerminalProtocol.EPS42_Reversal(tid, trxDate, trxTime, receiptNr, If(amount = "", lastAmount, amount)))
    End Function

    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim deadline As DateTime = Now.AddSeconds(10)
        While Not condition() AndAlso Now < deadline
            Thread.Sleep(50)
        End While
        Assert.True(condition())
    End Sub

    ''' <summary>
    ''' All files of one subfolder (EPS42Log, EJournal, Receipts) joined.
    ''' </summary>
    Public Function Files(ByVal subfolder As String, Optional ByVal pattern As String = "*") As String
        Return String.Join("", Directory.GetFiles(Path.Combine(Folder, subfolder), pattern).Select(Function(f) File.ReadAllText(f)))
    End Function

    ''' <summary>
    ''' The requests of the [SND] lines of the log, as they were sent.
    ''' </summary>
    Public Function Sent() As String()
        Return Files("EPS42Log").Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.StartsWith("[SND]")).Select(Function(l) l.Substring(33)).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        TerminalProtocol.EPS42_Close()
        Poll.Join()
        Directory.Delete(Folder, True)
    End Sub
End Class
