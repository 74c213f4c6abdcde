' Holds one frequency block's TX and RX bands, builds its text label, and draws each band's IMD
' range onto a WPF canvas as a filled rectangle with a text caption. The draw methods turn
' frequencies into canvas x positions from each band's StartFreq/StopFreq and StartPos/StopPos, so
' those values and DrawingCanvas must be set before drawing. Two private enable flags back the
' bindable properties; BlockTDDStatus reads and writes the same flags as one three-state value.
Imports System.ComponentModel
Imports System.Windows.Controls

Public Class BlockInfo
    Implements INotifyPropertyChanged

    Public TxBand As New TxRxBlock
    Public RxBand As New TxRxBlock
    Public BandStr, BlockStr As String
    Private TxEnable, RxEnable As Boolean
    Public BdType As BandType
    Public DrawingCanvas As Canvas

    ''' <summary>
    ''' Any IMD field left at zero makes the draw methods skip that band.
    ''' </summary>
    Public Sub New()
        With RxBand
            .hasIMD = 0
            .IMDStart = 0
            .IMDStop = 0
        End With
        With TxBand
            .hasIMD = 0
            .IMDStart = 0
            .IMDStop = 0
        End With
    End Sub

    ''' <summary>
    ''' Example: BandStr "B1", BlockStr "A" and TX enabled at 1920-1980 give "B1, Block A, TX:
    ''' 1920-1980 MHz". Inclusion follows the block flags, not each band's own Enable.
    ''' </summary>
    ReadOnly Property BandName As String
        Get
            'Convert inputs to block name style
            BandName = $"{BandStr}, Block {BlockStr}"

            If BlockTxEnable Then
                BandName = BandName & $", TX: {TxBand.StartFreq}-{TxBand.StopFreq} MHz"
            End If
            If BlockRxEnable Then
                BandName = BandName & $", RX: {RxBand.StartFreq}-{RxBand.StopFreq} MHz"
            End If
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub DrawLines(ByVal DrawBrush As Windows.Media.Brush)
        With RxBand
            If .Enable = False Or .hasIMD = 0 Or .IMDStart = 0 Or .IMDStop = 0 Then Exit Sub
            ' Linear mapping from frequency to x, rounded to Integer. Example: range 1920-1980
            ' over positions 100-400 puts IMDStart 1950 at 100 + 30*300/60 = 250.
            Dim StartLine As Integer = .StartPos + (.IMDStart - .StartFreq) * (.StopPos - .StartPos) / (.StopFreq - .StartFreq)
            Dim StopLine As Integer = .StartPos + (.IMDStop - .StartFreq) * (.StopPos - .StartPos) / (.StopFreq - .StartFreq)
            ' The +1 keeps a one-position range visible. Height uses the canvas's current
            ' ActualHeight, so the canvas must already be laid out.
            Dim Rect As Windows.Shapes.Rectangle = New Windows.Shapes.Rectangle With {.Stroke = DrawBrush, .Fill = DrawBrush, .Width = StopLine - StartLine + 1, .Height = Me.DrawingCanvas.ActualHeight}
            DrawingCanvas.Children.Add(Rect)
            Canvas.SetLeft(Rect, StartLine)
            Canvas.SetTop(Rect, 2)
        End With
    End Sub

    ''' <summary>
    ''' Same mapping as DrawLines, applied to the TX band.
    ''' </summary>
    Public Sub DrawLinesTX(ByVal DrawBrush As Windows.Media.Brush)
        With TxBand
            If .Enable = False Or .hasIMD = 0 Or .IMDStart = 0 Or .IMDStop = 0 Then Exit Sub
            Dim StartLine As Integer = .StartPos + (.IMDStart - .StartFreq) * (.StopPos - .StartPos) / (.StopFreq - .StartFreq)
            Dim StopLine As Integer = .StartPos + (.IMDStop - .StartFreq) * (.StopPos - .StartPos) / (.StopFreq - .StartFreq)
            Dim Rect As Windows.Shapes.Rectangle = New Windows.Shapes.Rectangle With {.Stroke = DrawBrush, .Fill = DrawBrush, .Width = StopLine - StartLine + 1, .Height = Me.DrawingCanvas.ActualHeight}
            DrawingCanvas.Children.Add(Rect)
            Canvas.SetLeft(Rect, StartLine)
            Canvas.SetTop(Rect, 2)
        End With
    End Sub

    ''' <summary>
    ''' Only needs TX hasIMD, not the IMD start and stop. For FDD, or when RX has no IMD, only the
    ''' TX value is shown; otherwise it shows "RX / TX".
    ''' </summary>
    Public Sub DrawLinesTXStr()
        With TxBand
            If .Enable = False Or .hasIMD = 0 Then Exit Sub
            Dim IMDStr As New TextBlock
            With IMDStr
                If BdType = BandType.FDD Or RxBand.hasIMD = 0 Then
                    .Text = CStr(TxBand.hasIMD)
                Else
                    .Text = $"{RxBand.hasIMD} / {TxBand.hasIMD}"
                End If
                .FontSize = 10
            End With
            DrawingCanvas.Children.Add(IMDStr)
            ' Measuring fills DesiredSize so the text can be centred between the band's start and
            ' stop positions; the 100x100 bound limits the measured width.
            IMDStr.Measure(New Windows.Size With {.Height = 100, .Width = 100})
            Canvas.SetTop(IMDStr, 2)
            Canvas.SetLeft(IMDStr, (.StopPos + .StartPos) / 2 - IMDStr.DesiredSize.Width / 2)
        End With
    End Sub
#Region "notifies"

    Public Property BlockTxEnable As Boolean
        Get
            Return TxEnable
        End Get
        Set(Value As Boolean)
            TxEnable = Value
            ' When the RX band is enabled, RX follows TX, raising the BlockRxEnable notice before
            ' BlockTxEnable's.
            If RxBand.Enable Then BlockRxEnable = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(BlockTxEnable)))
        End Set
    End Property
    Public Property BlockRxEnable As Boolean
        Get
            Return RxEnable
        End Get
        Set(Value As Boolean)
            RxEnable = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(BlockRxEnable)))
        End Set
    End Property
    Public Property BlockTDDStatus As TddStatus
        Get
            ' TX enabled without RX reports OFF.
            If TxEnable And RxEnable Then
                Return TddStatus.TXRX
            ElseIf RxEnable Then
                Return TddStatus.RX
            Else
                Return TddStatus.OFF
            End If
        End Get
        Set(Value As TddStatus)
            ' Writes the private fields directly, so only BlockTDDStatus is notified, not
            ' BlockTxEnable or BlockRxEnable.
            Select Case Value
                Case TddStatus.TXRX
                    TxEnable = True
                    RxEnable = True
                Case TddStatus.RX
                    TxEnable = False
                    RxEnable = True
                Case TddStatus.OFF
                    TxEnable = False
                    RxEnable = False
            End Select
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(BlockTDDStatus)))
        End Set
    End Property
#End Region
End Class
