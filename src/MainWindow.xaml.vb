' Passive intermodulation calculator window. Bands from an XML configuration are laid out one tab
' per group, each band drawn as a group box of clickable transmit and receive blocks.
' DataCollection gathers the selected blocks of the current tab into BandList. A BackgroundWorker
' then forms every multiset of transmit blocks of the chosen order, builds their sum and
' difference products in GetIMDBlocks, and logs overlaps with receive blocks in CalIMDBlocks. Hit
' counts and ranges are written back into the blocks and drawn when the run completes. BandList
' and the block hit fields are shared with the worker, so controls stay disabled between PreCal
' and PosCal.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Xml
Imports Microsoft.Win32
Imports System.IO
Imports System.Threading


Class MainWindow

    ''' <summary>
    ''' Obtained from the window resources in New rather than created here; the DoWork and
    ''' RunWorkerCompleted handlers below read and update BandList.
    ''' </summary>
    Dim bgWorker As BackgroundWorker
    ''' <summary>
    ''' One list of enabled bands per tab, indexed like TabCtrl.Items and rebuilt by LoadGUI;
    ''' ClearGUI empties every band's BlockList and drops the array.
    ''' </summary>
    Dim BandInfoList() As List(Of BandInfo)
    ''' <summary>
    ''' Blocks of the current tab whose transmit or receive side is selected, refilled by
    ''' DataCollection; the worker iterates it, so it must not change during a run.
    ''' </summary>
    Dim BandList As List(Of BlockInfo)
    ''' <summary>
    ''' One WrapPanel per tab holding that tab's band group boxes; LoadTab empties and refills it.
    ''' </summary>
    Dim WrPls() As WrapPanel
    ''' <summary>
    ''' Working configuration file: LoadGUI writes any other loaded file over it, and Customize and
    ''' Save read it.
    ''' </summary>
    Dim BandInfoFile As String = "Default"
    Dim StdBandFile As String = "StdBand"
    ''' <summary>
    ''' Log written by the worker through FileOpen with file number fi; it is deleted again when a
    ''' run is cancelled.
    ''' </summary>
    Dim OutputFile As String = "PIMLog.txt"
    ''' <summary>
    ''' Order 2 to 5 set by the start buttons; it chooses the loop depth in DoWork and the line
    ''' colour on completion.
    ''' </summary>
    Public imdorder As Integer
    ''' <summary>
    ''' Running hit number shared across all CalIMDBlocks calls of a run and shown in txtnumhits
    ''' when the run ends.
    ''' </summary>
    Public numHits As Integer
    Dim fi As Integer = 1

    ''' <summary>
    ''' Whether each tab's panel was built for the current width; a resize clears all entries so
    ''' LoadTab rebuilds tabs lazily.
    ''' </summary>
    Dim IsTabLoaded() As Boolean
    ''' <summary>
    ''' Index of the tab currently shown, or -1 while LoadGUI rebuilds; SelectionChanged resets this
    ''' tab before switching and restores it while a run is busy.
    ''' </summary>
    Dim PreTab As Integer

#Region "Initial Loading"

    Public Sub New()
        InitializeComponent()
        Me.bgWorker = CType(Me.FindResource("backgroundWorker"), BackgroundWorker)
    End Sub

    ''' <summary>
    ''' Detaches the tab handlers first, so clearing TabCtrl.Items, which changes the selection,
    ''' does not run TabCtrl_SelectionChanged against arrays being torn down; LoadGUI attaches them
    ''' again.
    ''' </summary>
    Private Sub ClearGUI()
        RemoveHandler Me.TabCtrl.SelectionChanged, AddressOf Me.TabCtrl_SelectionChanged
        RemoveHandler Me.TabCtrl.SizeChanged, AddressOf Me.TabCtrl_SizeChanged
        If Me.BandInfoList IsNot Nothing Then
            For Each bd In Me.BandInfoList
                If bd IsNot Nothing Then
                    For Each bk In bd
                        bk.BlockList.Clear()
                    Next
                End If
            Next
            Me.BandInfoList = Nothing
        End If

        If Me.BandList IsNot Nothing Then
            Me.BandList.Clear()
            Me.BandList = Nothing
        End If
        Me.TabCtrl.Items.Clear()
    End Sub

    ''' <summary>
    ''' Expects the document's last child to be a root whose children are tabs, each with a name
    ''' attribute and band nodes below it. With zero tabs nothing is built and the handlers stay
    ''' detached.
    ''' </summary>
    Private Sub LoadGUI(xmlfile As String, tabIdx As Integer)
        PreTab = -1
        Me.BandList = New List(Of BlockInfo)
        Dim xdf As XmlDocumentEncrypt = New XmlDocumentEncrypt()
        xdf.Load(xmlfile)
        Dim TabCount As Integer = xdf.LastChild.ChildNodes.Count
        If TabCount <> 0 Then
            ' Clamps the requested tab to the last one: with 3 tabs a request for 5 becomes 2.
            tabIdx = Math.Min(tabIdx, TabCount - 1)
            ReDim Me.BandInfoList(TabCount - 1)
            ReDim Me.WrPls(TabCount - 1)
            ReDim Me.IsTabLoaded(TabCount - 1)
            For i As Integer = 0 To xdf.LastChild.ChildNodes.Count - 1
                IsTabLoaded(i) = False
                Dim xNode As XmlNode = xdf.LastChild.ChildNodes(i)
                Me.BandInfoList(i) = New List(Of BandInfo)

                Dim wrpl As WrapPanel = New WrapPanel()
                Me.WrPls(i) = wrpl
                Dim scrl As ScrollViewer = New ScrollViewer
                scrl.Style = CType(Me.FindResource("MyScrollView"), Style)
                scrl.Content = wrpl
                Dim tabGrid As Grid = New Grid() With {.Background = Brushes.Gainsboro}
                tabGrid.Children.Add(scrl)
                Dim tbi As TabItem = New TabItem()
                tbi.Content = tabGrid
                tbi.Header = xNode.Attributes("name").Value
                Me.TabCtrl.Items.Add(tbi)

                ' Only nodes with children are read as bands. A band whose BandInfo constructor
                ' throws is reported by name and skipped, and bands with BandEnable false are
                ' dropped, so list positions need not match the XML.
                For Each tempNode As XmlNode In xNode.ChildNodes

                    If tempNode.ChildNodes.Count <> 0 Then
                        Dim b As BandInfo = Nothing
                        Try
                            b = New BandInfo(tempNode, tbi.Header)
                        Catch ex As Exception
                            Dim bandName As String = tempNode.Name
                            If tempNode.Attributes IsNot Nothing AndAlso tempNode.Attributes("name") IsNot Nothing Then
                                bandName = tempNode.Attributes("name").Value
                            End If
                            MsgBox(String.Format("Read Band '{0}' in Tab '{1}' Fail!", bandName, tbi.Header), MsgBoxStyle.Information, "Error")
                            Continue For
                        End Try

                        If b.BandEnable = True Then
                            Me.BandInfoList(i).Add(b)
                        End If
                    End If

                Next

                ' Group ordering makes the panel order independent of the order of bands in the
                ' file.
                Me.BandInfoList(i) = SortBands(Me.BandInfoList(i))
            Next

            ' A recalled file is copied over the working configuration, so later Customize and
            ' Save calls see it.
            If xmlfile <> Me.BandInfoFile Then
                xdf.Save(Me.BandInfoFile)
            End If

            ' The selected tab is built first and the handlers are attached only afterwards,
            ' paired with their removal in ClearGUI.
            TabCtrl.SelectedIndex = tabIdx
            LoadTab(tabIdx)
            PreTab = tabIdx
            AddHandler Me.TabCtrl.SelectionChanged, AddressOf Me.TabCtrl_SelectionChanged
            AddHandler Me.TabCtrl.SizeChanged, AddressOf Me.TabCtrl_SizeChanged

        End If
    End Sub


    ''' <summary>
    ''' Groups bands by GroupName and orders the groups by the lowest StartFreq of their members.
    ''' Each group is then sorted with List.Sort using BandInfo's own comparison. Example: group A
    ''' with starts 800 and 700 and group B with start 600 gives B's bands first, then A's in sorted
    ''' order. Lists of zero or one band come back unchanged.
    ''' </summary>
    Private Function SortBands(ByRef lst As List(Of BandInfo)) As List(Of BandInfo)

        If lst.Count <= 1 Then
            Return lst
        End If

        Dim gp As Dictionary(Of String, List(Of BandInfo)) = New Dictionary(Of String, List(Of BandInfo))
        Dim po As Dictionary(Of String, Double) = New Dictionary(Of String, Double)
        For Each bd In lst
            If gp.ContainsKey(bd.GroupName) Then
                gp(bd.GroupName).Add(bd)
                po(bd.GroupName) = Math.Min(po(bd.GroupName), bd.StartFreq)
            Else
                Dim nlst As List(Of BandInfo) = New List(Of BandInfo)
                nlst.Add(bd)
                gp.Add(bd.GroupName, nlst)
                po.Add(bd.GroupName, bd.StartFreq)
            End If
        Next

        Dim r As List(Of BandInfo) = New List(Of BandInfo)
        Dim gn = From kv In po
                 Order By kv.Value
                 Select kv.Key

        For Each str As String In gn
            gp(str).Sort()
            For Each bd In gp(str)
                r.Add(bd)
            Next
        Next
        Return r

    End Function
#End Region

#Region "Administration"
    ''' <summary>
    ''' Returns True only for a user whose upper-cased domain name differs from the machine name and
    ''' is in the admin list. For a local account Environment.UserDomainName equals the computer
    ''' name, so local users never qualify.
    ''' </summary>
    Private Function CheckUser() As Boolean
        Dim admin As List(Of String) = New List(Of String)
        admin.Add("GARLETRA")
        Dim curr As String = Environment.UserDomainName.ToUpper()
        Dim host As String = My.Computer.Name.ToUpper()
        If curr = host Then
            Return False
        End If
        If admin.Contains(curr) Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#Region "Form Loaded"

    ''' <summary>
    ''' Both files are required; End stops the application at once if either is missing.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If My.Computer.FileSystem.FileExists(BandInfoFile) = False Then
            MsgBox(String.Format("The file '{0}' is missing!", BandInfoFile), MsgBoxStyle.Critical)
            End
        End If

        If My.Computer.FileSystem.FileExists(StdBandFile) = False Then
            MsgBox(String.Format("The file '{0}' is missing!", StdBandFile), MsgBoxStyle.Critical)
            End
        End If

        ' The Customize and Save buttons appear only for users CheckUser accepts.
        If CheckUser() Then
            Me.btnCustomize.Visibility = Windows.Visibility.Visible
            Me.btnSave.Visibility = Windows.Visibility.Visible
        End If

        Dim ver As Version = My.Application.Info.Version
        Dim xdk As XmlDocumentEncrypt = New XmlDocumentEncrypt()
        xdk.Load(StdBandFile)
        Dim verstr As String = ""
        ' The standard-band version is appended to the title only if the loaded root carries a
        ' version attribute.
        If xdk.LastChild.Attributes("version") IsNot Nothing Then
            Dim stdver As String = xdk.LastChild.Attributes("version").Value
            verstr = String.Format(" -- StdBand Ver {0}", stdver)
        End If
        Me.Title = String.Format("Second to Fifth Order Passive Intermodulation (PIM) Calculator Ver. {0}.{1}.{2} (build {3}){4}", ver.Major, ver.Minor, ver.Build, ver.Revision, verstr)
        LoadGUI(BandInfoFile, 0)
    End Sub


#End Region

#Region "IMD calculator"

    ''' <summary>
    ''' Builds a band's group box as a three-row grid. Row 0 holds frequency labels with dashed
    ''' guide lines and row 1 the transmit and receive block buttons. Row 2 is a canvas kept as
    ''' band.BlockCanvas, on which blocks later draw their hit lines. Positions come from FreqPosDic
    ''' and each block's StartPos and Width, so LoadTab calls BlocksPosGen for the current width
    ''' first.
    ''' </summary>
    Private Sub InitBandGpBox(band As BandInfo)

        ' Group Box
        Dim gp As GroupBox = New GroupBox()
        Dim lbl As Label = New Label()
        lbl.Content = band.Name
        lbl.FontFamily = New System.Windows.Media.FontFamily("Arial")
        lbl.FontSize = 10
        lbl.FontWeight = FontWeights.Bold
        lbl.Background = Brushes.WhiteSmoke
        gp.Header = lbl
        gp.Margin = New Thickness(band.GpMargin)
        gp.Height = 100
        gp.Width = band.GpWidth
        gp.BorderBrush = Brushes.White
        Dim RowHeights() As Double = {40, 20, 10}
        Dim gpGrid As Grid = New Grid()
        For Each num As Double In RowHeights
            gpGrid.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(num)})
        Next
        gp.Content = gpGrid

        Dim canvases(RowHeights.Length - 1) As Canvas
        For i = 0 To canvases.Length - 1
            canvases(i) = New Canvas()
            gpGrid.Children.Add(canvases(i))
            Grid.SetRow(canvases(i), i)
        Next

        band.BlockCanvas = canvases(2)

        'Blocks

        Dim sp As Double
        Dim dash As DoubleCollection = New DoubleCollection()
        dash.Add(3)
        dash.Add(1)
        Dim mod2 As Integer = 0
        For Each frq In band.FreqPosDic.Keys
            sp = band.FreqPosDic(frq)
            Dim lb As Label = New Label()
            lb.Content = frq
            lb.FontSize = 11
            canvases(0).Children.Add(lb)
            ' Measuring gives DesiredSize before layout, so the label can be centred on its mark:
            ' at position 200 with width 30 it is placed at 185.
            lb.Measure(New Size() With {.Width = 100, .Height = 100})
            ' Labels alternate between top 0 and 10 so neighbouring frequencies do not overlap.
            ' Each dashed line starts below its label, at 20 or 30, and runs to 44, four pixels
            ' past row 0.
            Dim lyloc As Double = IIf(mod2 Mod 2 = 0, 20, 30)
            Dim lloc As Double = IIf(mod2 Mod 2 = 0, 0, 10)
            mod2 += 1
            Canvas.SetTop(lb, lloc)
            Canvas.SetLeft(lb, sp - lb.DesiredSize.Width / 2)

            Dim ln As System.Windows.Shapes.Line = New Windows.Shapes.Line() _
            With {.Stroke = Brushes.Black, .StrokeThickness = 1, .StrokeDashArray = dash, _
                 .X1 = sp, .X2 = sp, .Y1 = lyloc, .Y2 = RowHeights(0) + 4}
            canvases(0).Children.Add(ln)
        Next


        For i = 0 To band.BlockList.Count - 1

            Dim b As BlockInfo = band.BlockList(i)
            ' Each block draws its hit lines on the band's row-2 canvas.
            b.DrawingCanvas = band.BlockCanvas
            If b.TxBand.Enable Then
                sp = b.TxBand.StartPos
                Dim btn As Button = New Button()
                btn.Style = CType(Me.FindResource("MyButtonStyle"), Style)
                btn.Tag = band.Type.ToString
                btn.Content = band.BlockList(i).BlockStr
                btn.Width = band.BlockList(i).TxBand.Width
                btn.Height = RowHeights(1)

                ' In TwoWay mode the background shows the block's state through the converter. A
                ' background set in WrPl_Click is passed back through the converter into
                ' BlockTxEnable or, for TDD bands, BlockTDDStatus.
                Dim bindingR As Binding = New Binding()
                bindingR.Source = band.BlockList(i)
                If band.Type = BandType.FDD Then
                    bindingR.Path = New PropertyPath("BlockTxEnable", New Object() {})
                    bindingR.Mode = BindingMode.TwoWay
                    bindingR.Converter = New BoolToTXBkGdConverter()
                Else
                    bindingR.Path = New PropertyPath("BlockTDDStatus", New Object() {})
                    bindingR.Mode = BindingMode.TwoWay
                    bindingR.Converter = New BoolToTddBkGdConverter()
                End If

                bindingR.ConverterParameter = band.Type
                bindingR.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                btn.SetBinding(Button.BackgroundProperty, bindingR)
                canvases(1).Children.Add(btn)
                Canvas.SetLeft(btn, sp)
                Canvas.SetTop(btn, 0)

            End If

            ' TDD bands get no receive button.
            If band.Type <> BandType.TDD Then
                If b.RxBand.Enable Then
                    sp = b.RxBand.StartPos
                    Dim btn2 As Button = New Button()
                    btn2.Style = CType(Me.FindResource("MyButtonStyle2"), Style)
                    btn2.Tag = band.Type.ToString
                    btn2.Content = band.BlockList(i).BlockStr
                    btn2.Width = band.BlockList(i).RxBand.Width
                    btn2.Height = RowHeights(1)

                    Dim bindingR As Binding = New Binding()
                    bindingR.Source = band.BlockList(i)
                    bindingR.Path = New PropertyPath("BlockRxEnable", New Object() {})
                    bindingR.Mode = BindingMode.TwoWay
                    bindingR.Converter = New BoolToRXBkGdConverter()

                    bindingR.ConverterParameter = band.Type

                    bindingR.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged

                    btn2.SetBinding(Button.BackgroundProperty, bindingR)
                    canvases(1).Children.Add(btn2)
                    Canvas.SetLeft(btn2, sp)
                    Canvas.SetTop(btn2, 0)
                End If
            End If
        Next
        band.GpBox = gp
    End Sub

    ''' <summary>
    ''' Zeroes the hit count and hit range of both sides of every block on tab t and clears each
    ''' band's drawing canvas; t must be a valid index into BandInfoList.
    ''' </summary>
    Public Sub ClearBlocksIMDs(t As Integer)
        If BandInfoList IsNot Nothing Then
            For Each bd As BandInfo In BandInfoList(t)
                For j As Integer = 0 To bd.BlockList.Count - 1
                    Dim bk As TxRxBlock = bd.BlockList(j).RxBand
                    bk.hasIMD = 0
                    bk.IMDStart = 0
                    bk.IMDStop = 0
                    bd.BlockCanvas.Children.Clear()
                    bk = bd.BlockList(j).TxBand
                    bk.hasIMD = 0
                    bk.IMDStart = 0
                    bk.IMDStop = 0
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds BandList from the current tab after clearing earlier results. It keeps, in panel
    ''' order, each block with its transmit or receive side selected.
    ''' </summary>
    Private Sub DataCollection()

        ClearBlocksIMDs(TabCtrl.SelectedIndex)
        Me.BandList.Clear()
        Dim tddIndex As Integer = 1
        For Each bd As BandInfo In BandInfoList(TabCtrl.SelectedIndex)
            For j As Integer = 0 To bd.BlockList.Count - 1

                If bd.BlockList(j).BlockTxEnable = False And bd.BlockList(j).BlockRxEnable = False Then
                    Continue For
                End If

                ' TDD blocks are numbered 1, 2, 3 in order; with IsBdTddSync checked they all
                ' share 1. CalIMDBlocks skips receive blocks whose number is in a product's
                ' TddIdxList, so a product from a synchronised TDD transmitter is not checked
                ' against synchronised TDD receive blocks.
                If bd.Type = BandType.TDD Then
                    bd.BlockList(j).TxBand.TddIdx = tddIndex
                    bd.BlockList(j).RxBand.TddIdx = tddIndex
                    If Not IsBdTddSync.IsChecked Then
                        tddIndex += 1
                    End If
                End If

                Me.BandList.Add(bd.BlockList(j))
            Next
        Next
    End Sub
#End Region

#Region "Calulator Button"

    ''' <summary>
    ''' Start buttons stay disabled until PosCal, because RunWorkerAsync throws while the worker is
    ''' busy. Customize and Recall would rebuild BandList under the worker.
    ''' </summary>
    Private Sub PreCal()
        Me.btnstart2.IsEnabled = False
        Me.btnstart3.IsEnabled = False
        Me.btnstart4.IsEnabled = False
        Me.btnstart5.IsEnabled = False
        Me.btnreset.IsEnabled = False
        Me.btnfile.IsEnabled = False
        Me.btnCustomize.IsEnabled = False
        Me.btnRecall.IsEnabled = False
        Me.btncancel.IsEnabled = True
        Me.txtnumhits.Text = ""
        Me.DataCollection()
    End Sub

    Private Sub PosCal()
        Me.btnstart2.IsEnabled = True
        Me.btnstart3.IsEnabled = True
        Me.btnstart4.IsEnabled = True
        Me.btnstart5.IsEnabled = True
        Me.btnreset.IsEnabled = True
        Me.btnfile.IsEnabled = True
        Me.btnCustomize.IsEnabled = True
        Me.btnRecall.IsEnabled = True
        Me.btncancel.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Handles a block button click routed up to a panel. It changes the button's colour, which the
    ''' TwoWay binding turns into the block's selection, then refreshes BandList and shows transmit
    ''' overlaps between selected blocks.
    ''' </summary>
    Private Sub WrPl_Click(sender As Object, e As RoutedEventArgs)

        Dim bx As Button = TryCast(e.Source, Button)
        ' While the worker runs, a click would clear BandList and the hit counts it reads.
        If bx IsNot Nothing AndAlso Not bgWorker.IsBusy Then
            ' FDD buttons toggle between SpringGreen and White; other bands cycle SpringGreen,
            ' LightSeaGreen, LightBlue and back.
            If bx.Tag = "FDD" Then
                If bx.Background Is Brushes.SpringGreen Then
                    bx.Background = Brushes.White
                Else
                    bx.Background = Brushes.SpringGreen
                End If
            Else
                If bx.Background Is Brushes.SpringGreen Then
                    bx.Background = Brushes.LightSeaGreen
                ElseIf bx.Background Is Brushes.LightSeaGreen Then
                    bx.Background = Brushes.LightBlue
                Else
                    bx.Background = Brushes.SpringGreen
                End If
            End If

            Me.DataCollection()

            ' Each selected transmit block that overlaps a transmit side on the tab widens that
            ' side's hit range and adds one to its count, the block itself included when selected.
            ' Example: [1920 1980] against [1970 2000] records 1970 to 1980; ranges that only
            ' touch at an edge are skipped.
            For Each bd As BandInfo In BandInfoList(TabCtrl.SelectedIndex)

                For Each bk As BlockInfo In bd.BlockList
                    If bk.TxBand.Enable Then
                        For Each bb As BlockInfo In BandList
                            If bb.BlockTxEnable Then

                                With bk.TxBand
                                    If .StartFreq >= bb.TxBand.StopFreq Or .StopFreq <= bb.TxBand.StartFreq Then
                                        Continue For
                                    End If

                                    Dim osf As Double = Math.Max(.StartFreq, bb.TxBand.StartFreq)
                                    Dim osp As Double = Math.Min(.StopFreq, bb.TxBand.StopFreq)
                                    If (.hasIMD = 0) Then
                                        .IMDStart = osf
                                        .IMDStop = osp
                                    Else
                                        .IMDStart = Math.Min(osf, .IMDStart)
                                        .IMDStop = Math.Max(osp, .IMDStop)
                                    End If
                                    .hasIMD += 1
                                End With

                            End If

                        Next

                    End If
                Next
            Next

            ' Orange lines mark these transmit overlaps; ClearBlocksIMDs in the next
            ' DataCollection removes them.
            For Each bd As BandInfo In BandInfoList(TabCtrl.SelectedIndex)
                For Each bk As BlockInfo In bd.BlockList
                    bk.DrawLinesTX(Brushes.Orange)
                Next
            Next
        End If

    End Sub

#End Region

#Region "IMD Calculation"

    ''' <summary>
    ''' Builds the distinct sum and difference products of the given transmit blocks. The first
    ''' block is always added; each later block i is added or subtracted by bit i-1 of k, so n
    ''' blocks give 2^(n-1) patterns. Example with A, B, C: k=0 gives A-B-C, k=1 A+B-C, k=2 A-B+C,
    ''' k=3 A+B+C. Returns Nothing for fewer than two blocks or if any is not enabled; the range
    ''' arithmetic comes from TxRxBlock's + and - operators.
    ''' </summary>
    Public Function GetIMDBlocks(txbks As List(Of TxRxBlock)) As List(Of IMDBlock)

        If (txbks.Count < 2) Then
            Return Nothing
        End If

        For Each tb As TxRxBlock In txbks
            If tb.Enable = False Then
                Return Nothing
            End If
        Next

        ' TxBlocks lists each distinct block once, so a block used twice in the multiset gets one
        ' increment per hit; TddIdxList keeps only positive indexes.
        Dim TddIdxList As List(Of Integer) = New List(Of Integer)
        Dim TxBlocks As List(Of TxRxBlock) = New List(Of TxRxBlock)
        For Each tb As TxRxBlock In txbks
            If TxBlocks.Contains(tb) = False Then
                TxBlocks.Add(tb)
            End If
            If tb.TddIdx > 0 AndAlso TddIdxList.Contains(tb.TddIdx) = False Then
                TddIdxList.Add(tb.TddIdx)
            End If
        Next

        Dim IMD As List(Of TxRxBlock) = New List(Of TxRxBlock)
        Dim IMDBlocks As List(Of IMDBlock) = New List(Of IMDBlock)

        Dim sign(txbks.Count - 1) As Boolean

        For k As UInteger = 0 To (System.Math.Pow(2, txbks.Count - 1) - 1)
            Dim kbk As TxRxBlock = New TxRxBlock()
            kbk.StartFreq = txbks(0).StartFreq
            kbk.StopFreq = txbks(0).StopFreq
            sign(0) = True
            For i = 1 To txbks.Count - 1
                If ((Math.Pow(2, i - 1)) And k) = 0 Then
                    kbk -= txbks(i)
                    sign(i) = False
                Else
                    kbk += txbks(i)
                    sign(i) = True
                End If
            Next


            ' A product with a negative end is mirrored: all signs are flipped, both ends made
            ' positive and swapped if needed. Example: [-50 10] becomes [50 10], then [10 50], and
            ' the logged formula starts with minus the first block.
            With kbk
                If (.StartFreq < 0 Or .StopFreq < 0) Then
                    For i = 0 To sign.Length - 1
                        sign(i) = Not sign(i)
                    Next
                End If
                If .StartFreq < 0 Then
                    .StartFreq *= -1
                End If
                If .StopFreq < 0 Then
                    .StopFreq *= -1
                End If
                If .StartFreq > .StopFreq Then
                    Dim t As Double = .StartFreq
                    .StartFreq = .StopFreq
                    .StopFreq = t
                End If
            End With

            ' A pattern yielding a range equal, by TxRxBlock's = operator, to one already listed
            ' is skipped.
            Dim flg As Boolean = False
            For Each j As TxRxBlock In IMD
                If kbk = j Then
                    flg = True
                    Exit For
                End If
            Next

            If flg Then
                Continue For
            End If
            IMD.Add(kbk)
            Dim imdBlk As IMDBlock
            With kbk
                imdBlk.StartFreq = .StartFreq
                imdBlk.StopFreq = .StopFreq
                ' Every product of this call shares the same TddIdxList and TxBlocks lists.
                imdBlk.TddIdxList = TddIdxList
                imdBlk.TxBlocks = TxBlocks
                Dim str As String = ""
                For i = 0 To txbks.Count - 1
                    If sign(i) = True Then
                        ' CalStr spells the pattern as one signed term per block in input order,
                        ' followed by the resulting range.
                        str = String.Format("{0}+ {1} ", str, txbks(i))
                    Else
                        str = String.Format("{0}- {1} ", str, txbks(i))
                    End If
                Next
                imdBlk.CalStr = str & String.Format("= [{0} {1}]", .StartFreq, .StopFreq)
                IMDBlocks.Add(imdBlk)
            End With
        Next

        Return IMDBlocks
    End Function

    ''' <summary>
    ''' Checks every product against every selected receive block. Each overlap is logged with a
    ''' running number in numHits and widens the receive block's hit range. Nothing in IMD means
    ''' there are no products.
    ''' </summary>
    Private Sub CalIMDBlocks(IMD As List(Of IMDBlock), e As System.ComponentModel.DoWorkEventArgs)
        If IMD Is Nothing Then
            Return
        End If
        For i = 0 To BandList.Count - 1
            If BandList(i).BlockRxEnable Then
                ' Check if current block overlap with any IMDs
                For j = 0 To IMD.Count - 1
                    ' Receive blocks whose TDD index matches a transmitter of the product are
                    ' skipped.
                    If IMD(j).TddIdxList.Contains(BandList(i).RxBand.TddIdx) Then
                        Continue For
                    End If
                    ' Comparisons are strict: a product ending exactly where the receive block
                    ' starts is not a hit.
                    If Not (BandList(i).RxBand.StartFreq >= IMD(j).StopFreq Or BandList(i).RxBand.StopFreq <= IMD(j).StartFreq) Then
                        numHits += 1
                        Dim olpstart As Double = Math.Max(BandList(i).RxBand.StartFreq, IMD(j).StartFreq)
                        Dim olpstop As Double = Math.Min(BandList(i).RxBand.StopFreq, IMD(j).StopFreq)
                        ' Example: receive [1920 1980] and product [1970 2010] log overlap [1970
                        ' 1980], Total 10 MHz out of 60 MHz.
                        Dim outstr As String = String.Format("{0}: {1}, overlap {2}, [{3} {4}], Total {5} MHz out of {6} MHz overlapped.", numHits, IMD(j).CalStr, BandList(i).BandStr, olpstart, olpstop, olpstop - olpstart, BandList(i).RxBand.StopFreq - BandList(i).RxBand.StartFreq)
                        PrintLine(fi, outstr)

                        With BandList(i).RxBand
                            If (.hasIMD = 0) Then
                                .IMDStart = olpstart
                                .IMDStop = olpstop
                            Else
                                .IMDStart = Math.Min(olpstart, .IMDStart)
                                .IMDStop = Math.Max(olpstop, .IMDStop)
                            End If
                            .hasIMD += 1
                            ' Each distinct transmit block of the product is credited once per
                            ' hit.
                            For Each tp In IMD(j).TxBlocks
                                tp.hasIMD += 1
                            Next

                        End With
                    End If

                    ' Checked once per product per receive block, so Stop takes effect inside the
                    ' current combination; DoWork then leaves its loops.
                    If bgWorker IsNot Nothing Then

                        ' The file is closed here, before RunWorkerCompleted deletes the log of
                        ' the cancelled run.
                        If bgWorker.CancellationPending = True Then
                            FileClose(fi)
                            e.Cancel = True
                            Exit Sub
                        End If

                    End If
                Next
            End If
        Next
    End Sub

#End Region

#Region "bgWorker"

    ''' <summary>
    ''' Runs on the worker thread and writes the log header and the selected block names. For the
    ''' chosen order it then enumerates every multiset of transmit-enabled blocks, each inner index
    ''' starting at the outer one, so repeats such as A, A, B are included. With three transmitters,
    ''' order 2 gives 6 multisets and order 3 gives 10. Each multiset passes through GetIMDBlocks
    ''' and CalIMDBlocks.
    ''' </summary>
    Private Sub backgroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        FileOpen(fi, OutputFile, OpenMode.Output)
        PrintLine(fi, "GARLETRA")
        ' An unsupported order only logs a notice; the Select below then runs no loop.
        Select Case Me.imdorder
            Case Is = 2
                PrintLine(fi, "Second Order Passive Intermodulation Calculator")
            Case Is = 3
                PrintLine(fi, "Third Order Passive Intermodulation Calculator")
            Case Is = 4
                PrintLine(fi, "Fourth Order Passive Intermodulation Calculator")
            Case Is = 5
                PrintLine(fi, "Fifth Order Passive Intermodulation Calculator")
            Case Else
                PrintLine(fi, String.Format("{0} Order is not supported!", Me.imdorder))
        End Select
        PrintLine(fi, DateTime.Now.ToString)
        PrintLine(fi, "________________________________")
        PrintLine(fi, "BLOCKS SELECTED:")
        For i = 0 To BandList.Count - 1
            PrintLine(fi, BandList(i).BandName)
        Next
        PrintLine(fi, "________________________________")
        ' numHits counts hits across all CalIMDBlocks calls of this run.
        numHits = 0

        Select Case Me.imdorder
            Case Is = 2
                For a = 0 To BandList.Count - 1
                    If BandList(a).BlockTxEnable Then
                        For b = a To BandList.Count - 1
                            If BandList(b).BlockTxEnable Then
                                Dim lst As List(Of TxRxBlock) = New List(Of TxRxBlock)
                                lst.Add(BandList(a).TxBand)
                                lst.Add(BandList(b).TxBand)
                                Dim imdblocklst As List(Of IMDBlock) = GetIMDBlocks(lst)
                                ' e.Cancel set inside CalIMDBlocks ends DoWork at once; the file
                                ' is already closed there.
                                CalIMDBlocks(imdblocklst, e) : If e.Cancel Then Exit Sub
                            End If
                        Next
                    End If
                Next
            Case Is = 3
                For a = 0 To BandList.Count - 1
                    If BandList(a).BlockTxEnable Then
                        For b = a To BandList.Count - 1
                            If BandList(b).BlockTxEnable Then
                                For c = b To BandList.Count - 1
                                    If BandList(c).BlockTxEnable Then
                                        Dim lst As List(Of TxRxBlock) = New List(Of TxRxBlock)
                                        lst.Add(BandList(a).TxBand)
                                        lst.Add(BandList(b).TxBand)
                                        lst.Add(BandList(c).TxBand)
                                        Dim imdblocklst As List(Of IMDBlock) = GetIMDBlocks(lst)
                                        CalIMDBlocks(imdblocklst, e) : If e.Cancel Then Exit Sub
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
            Case Is = 4
                For a = 0 To BandList.Count - 1
                    If BandList(a).BlockTxEnable Then
                        For b = a To BandList.Count - 1
                            If BandList(b).BlockTxEnable Then
                                For c = b To BandList.Count - 1
                                    If BandList(c).BlockTxEnable Then
                                        For d = c To BandList.Count - 1
                                            If BandList(d).BlockTxEnable Then
                                                Dim lst As List(Of TxRxBlock) = New List(Of TxRxBlock)
                                                lst.Add(BandList(a).TxBand)
                                                lst.Add(BandList(b).TxBand)
                                                lst.Add(BandList(c).TxBand)
                                                lst.Add(BandList(d).TxBand)
                                                Dim imdblocklst As List(Of IMDBlock) = GetIMDBlocks(lst)
                                                CalIMDBlocks(imdblocklst, e) : If e.Cancel Then Exit Sub
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
            Case Is = 5
                For a = 0 To BandList.Count - 1
                    If BandList(a).BlockTxEnable Then
                        For b = a To BandList.Count - 1
                            If BandList(b).BlockTxEnable Then
                                For c = b To BandList.Count - 1
                                    If BandList(c).BlockTxEnable Then
                                        For d = c To BandList.Count - 1
                                            If BandList(d).BlockTxEnable Then
                                                For f = d To BandList.Count - 1
                                                    If BandList(f).BlockTxEnable Then
                                                        Dim lst As List(Of TxRxBlock) = New List(Of TxRxBlock)
                                                        lst.Add(BandList(a).TxBand)
                                                        lst.Add(BandList(b).TxBand)
                                                        lst.Add(BandList(c).TxBand)
                                                        lst.Add(BandList(d).TxBand)
                                                        lst.Add(BandList(f).TxBand)
                                                        Dim imdblocklst As List(Of IMDBlock) = GetIMDBlocks(lst)
                                                        CalIMDBlocks(imdblocklst, e) : If e.Cancel Then Exit Sub
                                                    End If
                                                Next
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
        End Select
        FileClose(fi)
    End Sub

    ''' <summary>
    ''' Back on the UI thread: on cancel the partial log is removed and on error the message is
    ''' shown; both re-enable the buttons.
    ''' </summary>
    Private Sub BackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If e.Cancelled Then
            PosCal()
            If File.Exists(OutputFile) Then
                File.Delete(OutputFile)
            End If
        ElseIf Not (e.Error Is Nothing) Then
            MsgBox("Error:" & e.Error.Message)
            PosCal()
        Else
            ' On success the hit count is shown and numHits is reset before the buttons come back.
            Me.txtnumhits.Text = numHits
            numHits = 0
            PosCal()

            ' totalRxTest sums hits over all receive blocks and is the denominator below.
            Dim totalRxTest As Integer = 0
            Dim totalTxTest As Integer = 0


            For Each bk As BlockInfo In Me.BandList
                totalRxTest += bk.RxBand.hasIMD
                totalTxTest += bk.TxBand.hasIMD
            Next

            Dim totalRxIMD As Double = 0


            ' totalRxIMD adds, in MHz, the width of each hit receive block's range from its lowest
            ' to its highest overlap. Each receive count is then replaced by its share of all
            ' receive hits in percent, rounded to one decimal: counts 3 and 1 become 75 and 25.
            For Each bk As BlockInfo In Me.BandList
                If bk.RxBand.hasIMD > 0 Then
                    totalRxIMD += (bk.RxBand.IMDStop - bk.RxBand.IMDStart)
                End If
                bk.RxBand.hasIMD = Math.Round(100 * bk.RxBand.hasIMD / totalRxTest, 1)
                bk.TxBand.hasIMD = Math.Round(100 * bk.TxBand.hasIMD / totalRxTest, 1)
            Next

            Me.txtMHzhits.Text = String.Format("{0}", totalRxIMD)

            ' Line colour marks the order: pink for 2, red for 3, violet for 4, olive for 5.
            For Each bk As BlockInfo In Me.BandList
                Select Case imdorder
                    Case = 2
                        bk.DrawLines(Brushes.DeepPink)
                    Case = 3
                        bk.DrawLines(Brushes.Red)
                    Case 4
                        bk.DrawLines(Brushes.DarkViolet)
                    Case 5
                        bk.DrawLines(Brushes.OliveDrab)
                End Select
            Next
        End If
    End Sub

#End Region

#Region "Button"
    ''' <summary>
    ''' The order is set before PreCal so DoWork reads it, and PreCal rebuilds BandList before
    ''' RunWorkerAsync hands it to the worker.
    ''' </summary>
    Private Sub btnstart2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        imdorder = 2
        PreCal()
        bgWorker.RunWorkerAsync()
    End Sub

    Private Sub btnstart3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        imdorder = 3
        PreCal()
        bgWorker.RunWorkerAsync()
    End Sub


    Private Sub btnstart4_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        imdorder = 4
        PreCal()
        bgWorker.RunWorkerAsync()
    End Sub

    Private Sub btnstart5_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        imdorder = 5
        PreCal()
        bgWorker.RunWorkerAsync()
    End Sub


    Private Sub btnreset_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Reset(TabCtrl.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Clears the results and, through BandInfo.Clear, the band state on tab t, then empties the
    ''' hit count box; it serves the reset button and the tab being left.
    ''' </summary>
    Private Sub Reset(t As Integer)
        Me.ClearBlocksIMDs(t)

        For Each bdl As BandInfo In BandInfoList(t)
            bdl.Clear()
        Next
        Me.txtnumhits.Clear()
    End Sub

    ''' <summary>
    ''' CancelAsync only raises CancellationPending; the run stops at the next check in
    ''' CalIMDBlocks.
    ''' </summary>
    Private Sub btncancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        bgWorker.CancelAsync()
    End Sub

    ''' <summary>
    ''' Opens the log with the editor at a fixed Windows path, and only if a run has written the
    ''' log.
    ''' </summary>
    Private Sub btnfile_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If File.Exists(OutputFile) Then
            Process.Start("C:\WINDOWS\NOTEPAD.EXE", OutputFile)
        End If
    End Sub

#End Region

#Region "Customiztion"
    ''' <summary>
    ''' CustWin edits the working file. If the dialog returns False nothing changes; otherwise the
    ''' window is disabled and rebuilt at the tab the dialog reports.
    ''' </summary>
    Private Sub btnCustomize_Click(sender As Object, e As RoutedEventArgs)
        Dim cWin = New CustWin(Me.BandInfoFile, Me.PreTab, Me.StdBandFile)
        If Not cWin.ShowDialog() Then
            Exit Sub
        End If
        Me.IsEnabled = False
        ClearGUI()
        Me.LoadGUI(Me.BandInfoFile, cWin.LoadTabIdx)
        Me.IsEnabled = True
    End Sub

#End Region

#Region "CustomResize"
    ''' <summary>
    ''' Block positions depend on the control's width, so every tab is marked stale and only the
    ''' visible one is rebuilt; the others rebuild when selected.
    ''' </summary>
    Private Sub TabCtrl_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        For i = 0 To IsTabLoaded.Length - 1
            IsTabLoaded(i) = False
        Next
        LoadTab(TabCtrl.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Builds tab t's panel unless it is already built for the current width; out-of-range indexes,
    ''' including -1 when nothing is selected, are ignored.
    ''' </summary>
    Private Sub LoadTab(t As Integer)
        If (t < 0 Or t > TabCtrl.Items.Count - 1) Then
            Return
        End If

        If IsTabLoaded(t) = True Then
            Return
        End If

        If WrPls(t).Children.Count > 0 Then
            ' Children are removed from the end so the indexes of the remaining children do not
            ' shift.
            For i = WrPls(t).Children.Count - 1 To 0 Step -1

                WrPls(t).Children.RemoveAt(i)
            Next

        End If

        For Each bi As BandInfo In BandInfoList(t)
            ' BlocksPosGen gets the width minus a 30-pixel allowance before InitBandGpBox places
            ' labels and buttons from the band's positions.
            bi.BlocksPosGen(TabCtrl.ActualWidth - 30)
            InitBandGpBox(bi)
            WrPls(t).Children.Add(bi.GpBox)
        Next
        IsTabLoaded(t) = True
    End Sub

    ''' <summary>
    ''' Copies the working configuration to a chosen .bin file by loading and re-saving it through
    ''' XmlDocumentEncrypt, so the copy has the same line format.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs)
        Dim sv As SaveFileDialog = New SaveFileDialog()
        sv.InitialDirectory = My.Application.Info.DirectoryPath
        sv.DefaultExt = ".bin"
        sv.Filter = "Binary Files|*.bin"

        If (sv.ShowDialog() = True) Then
            Dim xdf As XmlDocumentEncrypt = New XmlDocumentEncrypt()
            xdf.Load(Me.BandInfoFile)
            xdf.Save(sv.FileName)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the window from a chosen file at tab 0; LoadGUI also saves that file over the
    ''' working file.
    ''' </summary>
    Private Sub btnRecall_Click(sender As Object, e As RoutedEventArgs)
        Dim op As OpenFileDialog = New OpenFileDialog()
        op.InitialDirectory = My.Application.Info.DirectoryPath
        op.DefaultExt = ".bin"
        op.Filter = "Binary Files|*.bin"

        If (op.ShowDialog() = True) Then
            Me.IsEnabled = False
            ClearGUI()
            LoadGUI(op.FileName, 0)
            Me.IsEnabled = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Events with no tabs or no selection are ignored.
    ''' </summary>
    Private Sub TabCtrl_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If (TabCtrl.Items.Count = 0 Or TabCtrl.SelectedIndex < 0) Then
            Return
        End If

        ' A switch during a run would reset the blocks the worker reads, so it is undone.
        If bgWorker.IsBusy Then
            ' Setting the index back raises this handler again, which sets the same index and
            ' stops.
            TabCtrl.SelectedIndex = PreTab : Return
        End If

        ' The tab being left is reset so its selections, hits and lines do not carry over; PreTab
        ' is -1 only during a rebuild.
        If PreTab >= 0 Then
            Reset(PreTab)
        End If

        LoadTab(TabCtrl.SelectedIndex)
        PreTab = TabCtrl.SelectedIndex
    End Sub

End Class
