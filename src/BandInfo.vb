Imports System.Globalization
Imports System.Windows.Controls
Imports System.Xml

''' <summary>
''' One band of a tab, read from a Band element as CustWin writes it, with its blocks and, once
''' BlocksPosGen has run, the pixel place of every block edge in its group box.
''' </summary>
Public Class BandInfo
    Implements IComparable(Of BandInfo)

    Public Name As String
    Public Type As BandType
    Public BandEnable As Boolean
    Public GroupName As String
    ''' <summary>
    ''' The lowest Tx or Rx start of the band's blocks, the measure CustWin sorts bands by.
    ''' </summary>
    Public StartFreq As Double
    Public BlockList As New List(Of BlockInfo)
    Public GpMargin As Double
    Public GpWidth As Double
    ''' <summary>
    ''' Every block edge frequency and its x in the group box, in frequency order.
    ''' </summary>
    Public FreqPosDic As New SortedDictionary(Of Double, Double)
    Public BlockCanvas As Canvas
    Public GpBox As GroupBox

    ''' <summary>
    ''' Throws when an attribute is missing or a frequency is not an en-US number.
    ''' </summary>
    Public Sub New(node As XmlNode, group As String)
        Name = node.Attributes("name").Value
        Type = [Enum].Parse(GetType(BandType), node.Attributes("type").Value)
        BandEnable = Convert.ToBoolean(node.Attributes("enable").Value)
        GroupName = group
        Dim first As Boolean = True
        For Each bknd As XmlNode In node.ChildNodes
            Dim bk As New BlockInfo With {.BandStr = Name, .BlockStr = bknd.Attributes("name").Value, .BdType = Type}
            ReadRange(bknd.Attributes("Tx"), bk.TxBand)
            ' A TDD block sends and receives on its one range.
            If Type = BandType.TDD Then
                ReadRange(bknd.Attributes("Tx"), bk.RxBand)
            Else
                ReadRange(bknd.Attributes("Rx"), bk.RxBand)
            End If
            For Each half As TxRxBlock In {bk.TxBand, bk.RxBand}
                If half.Enable AndAlso (first Or half.StartFreq < StartFreq) Then
                    StartFreq = half.StartFreq
                    first = False
                End If
            Next
            BlockList.Add(bk)
        Next
    End Sub

    Private Sub ReadRange(att As XmlAttribute, half As TxRxBlock)
        If att Is Nothing Then Exit Sub
        Dim freqs As String() = att.Value.Split(","c)
        half.StartFreq = Double.Parse(freqs(0), CultureInfo.CreateSpecificCulture("en-US"))
        half.StopFreq = Double.Parse(freqs(1), CultureInfo.CreateSpecificCulture("en-US"))
        half.Enable = True
    End Sub

    Public Function CompareTo(other As BandInfo) As Integer Implements IComparable(Of BandInfo).CompareTo
        Return StartFreq.CompareTo(other.StartFreq)
    End Function

    ''' <summary>
    ''' Sizes the group box to fit width with its margins and maps the band's lowest to highest
    ''' block edge linearly onto the box, 40 pixels in from each side so the edge labels fit.
    ''' </summary>
    Public Sub BlocksPosGen(width As Double)
        Dim pad As Double = 40
        GpMargin = 5
        GpWidth = width - 2 * GpMargin
        FreqPosDic.Clear()
        For Each bk In BlockList
            For Each half As TxRxBlock In {bk.TxBand, bk.RxBand}
                If half.Enable Then
                    FreqPosDic(half.StartFreq) = 0
                    FreqPosDic(half.StopFreq) = 0
                End If
            Next
        Next
        If FreqPosDic.Count = 0 Then Exit Sub
        Dim lo As Double = FreqPosDic.Keys.First, hi As Double = FreqPosDic.Keys.Last
        For Each frq In FreqPosDic.Keys.ToList()
            FreqPosDic(frq) = pad + (frq - lo) * (GpWidth - 2 * pad) / (hi - lo)
        Next
        For Each bk In BlockList
            For Each half As TxRxBlock In {bk.TxBand, bk.RxBand}
                If half.Enable Then
                    half.StartPos = FreqPosDic(half.StartFreq)
                    half.StopPos = FreqPosDic(half.StopFreq)
                    half.Width = half.StopPos - half.StartPos
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Unselects every block through its properties, so the bound buttons repaint.
    ''' </summary>
    Public Sub Clear()
        For Each bk In BlockList
            bk.BlockTxEnable = False
            bk.BlockRxEnable = False
            bk.BlockTDDStatus = TddStatus.OFF
        Next
    End Sub
End Class
