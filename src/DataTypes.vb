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

Public Enum BandType As Byte
    FDD = 0
    TDD = 1
End Enum

Public Enum TddStatus
    OFF = 0
    RX = 1
    TXRX = 2
End Enum
