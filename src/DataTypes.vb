''' <summary>
''' Copies of this structure share the same TddIdxList and TxBlocks lists.
''' </summary>
Public Structure IMDBlock
    Public StartFreq As Double
    Public StopFreq As Double
    Public CalStr As String
    Public TddIdxList As List(Of Integer)
    Public TxBlocks As List(Of TxRxBlock)
End Structure

''' <summary>
''' One half, transmit or receive, of a block: its range in MHz, its place in pixels and its hits.
''' A class, so a hit credited through any list reaches the block itself.
''' </summary>
Public Class TxRxBlock
    Public StartFreq As Double
    Public StopFreq As Double
    Public Enable As Boolean
    Public hasIMD As Double
    Public IMDStart As Double
    Public IMDStop As Double
    Public StartPos As Double
    Public StopPos As Double
    Public Width As Double
    Public TddIdx As Integer

    Public Shared Operator +(a As TxRxBlock, b As TxRxBlock) As TxRxBlock
        Return New TxRxBlock With {.StartFreq = a.StartFreq + b.StartFreq, .StopFreq = a.StopFreq + b.StopFreq}
    End Operator

    Public Shared Operator -(a As TxRxBlock, b As TxRxBlock) As TxRxBlock
        Return New TxRxBlock With {.StartFreq = a.StartFreq - b.StopFreq, .StopFreq = a.StopFreq - b.StartFreq}
    End Operator

    Public Shared Operator =(a As TxRxBlock, b As TxRxBlock) As Boolean
        Return a.StartFreq = b.StartFreq And a.StopFreq = b.StopFreq
    End Operator

    Public Shared Operator <>(a As TxRxBlock, b As TxRxBlock) As Boolean
        Return Not a = b
    End Operator

    Public Overrides Function ToString() As String
        Return String.Format("[{0} {1}]", StartFreq, StopFreq)
    End Function
End Class

Public Enum BandType As Byte
    FDD = 0
    TDD = 1
End Enum

Public Enum TddStatus
    OFF = 0
    RX = 1
    TXRX = 2
End Enum
