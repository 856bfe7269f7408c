''' <summary>
''' Calls into the native EPS48 driver library (EPS48.dll on Windows, libEPS48.so elsewhere).
''' The message buffers are passed ByVal As String, so a buffer the driver fills is copied back.
''' </summary>
Public Class Eps48Driver
    Public Declare Function EPS48_InitProtEx Lib "EPS48" (ByVal port As Short, ByVal baudrate As Short, ByVal fifo As String, ByVal fifolen As Short) As Short
    Public Declare Function EPS48_StartProt Lib "EPS48" () As Short
    Public Declare Function EPS48_StopProt Lib "EPS48" () As Short
    Public Declare Function EPS48_SetStatus Lib "EPS48" (ByVal status As Short) As Short
    Public Declare Function EPS48_Send Lib "EPS48" (ByVal msg As String, ByVal len As Short) As Short
    Public Declare Function EPS48_GetStatus Lib "EPS48" (ByRef state As Short, ByRef status As Short) As Short
    Public Declare Function EPS48_Receive Lib "EPS48" (ByVal buf As String, ByVal len As Integer) As Integer

    ''' <summary>
    ''' Names the error codes of the driver (-1 to -3) and of the EPS42 functions (-8 to -10).
    ''' </summary>
    Public Shared Function ErrorState(ByVal error_code As Integer) As String
        Select Case error_code
            Case -1
                Return "port cannot be opened (-1)"
            Case -2
                Return "protocol not initialised (-2)"
            Case -3
                Return "protocol not running (-3)"
            Case -8
                Return "wrong length (-8)"
            Case -9
                Return "invalid or non-numeric value (-9)"
            Case -10
                Return "argument is Nothing (-10)"
            Case Else
                Return "unknown error (" & error_code & ")"
        End Select
    End Function
End Class
