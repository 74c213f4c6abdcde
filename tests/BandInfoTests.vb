Imports System.Xml
Imports Universal_PIM_Calculator
Imports Xunit

Public Class BandInfoTests
    ''' <summary>
    ''' Builds a band from an inline Band element and always gives it the group name "Tab", so tests
    ''' need no shipped file.
    ''' </summary>
    Private Shared Function Band(xml As String) As BandInfo
        Dim doc As New XmlDocument()
        doc.LoadXml(xml)
        Return New BandInfo(doc.DocumentElement, "Tab")
    End Function

    ''' <summary>
    ''' Takes the tab at the given index under the shipped Default plan's last node, then finds the
    ''' band by its name attribute; the tab's own name becomes the group name.
    ''' </summary>
    Private Shared Function ShippedBand(tab As Integer, name As String) As BandInfo
        Dim tabNode As XmlNode = ShippedFilesTests.LoadShipped("Default").LastChild.ChildNodes(tab)
        Return New BandInfo(tabNode.SelectSingleNode($"Band[@name='{name}']"), tabNode.Attributes("name").Value)
    End Function

    <Fact>
    Public Sub ReadsFddTddAndDisabledBandsOfTheShippedPlan()
        Dim fdd As BandInfo = ShippedBand(0, "B1 2100")
        Assert.Equal("Europe", fdd.GroupName)
        Assert.Equal(BandType.FDD, fdd.Type)
        Assert.True(fdd.BandEnable)
        ' 1920 is the Rx start, which is below the Tx start of 2110, so StartFreq is the lowest
        ' start over both halves.
        Assert.Equal(1920, fdd.StartFreq)
        Assert.Equal({"A", "B", "C"}, fdd.BlockList.Select(Function(b) b.BlockStr))
        Dim bk As BlockInfo = fdd.BlockList(0)
        Assert.Equal("B1 2100", bk.BandStr)
        Assert.Equal(BandType.FDD, bk.BdType)
        Assert.Equal({2110.0, 2130.0, 1920.0, 1940.0}, {bk.TxBand.StartFreq, bk.TxBand.StopFreq, bk.RxBand.StartFreq, bk.RxBand.StopFreq})
        Assert.True(bk.TxBand.Enable And bk.RxBand.Enable)

        ' A TDD block reads its Rx half from the Tx attribute, so the Rx half is enabled and
        ' matches the Tx range.
        Dim tdd As BlockInfo = ShippedBand(0, "B38 2600").BlockList(1)
        Assert.Equal(BandType.TDD, tdd.BdType)
        Assert.True(tdd.RxBand.Enable)
        Assert.Equal({2595.0, 2620.0}, {tdd.RxBand.StartFreq, tdd.RxBand.StopFreq})

        ' A disabled band is still read in full, and 780.5 checks that the decimal point parses
        ' under en-US.
        Dim off As BandInfo = ShippedBand(0, "B28 700")
        Assert.False(off.BandEnable)
        Assert.Equal(780.5, off.BlockList(1).TxBand.StartFreq)
    End Sub

    <Fact>
    Public Sub SelectingTxAlsoSelectsAnExistingRxHalf()
        Dim fdd As BlockInfo = ShippedBand(0, "B1 2100").BlockList(0)
        fdd.BlockTxEnable = True
        Assert.True(fdd.BlockRxEnable)
        Assert.Equal("B1 2100, Block A, TX: 2110-2130 MHz, RX: 1920-1940 MHz", fdd.BandName)
        ' This band has no Rx attribute, so ReadRange leaves the Rx half disabled and selecting Tx
        ' cannot select it.
        Dim txOnly As BlockInfo = Band("<Band name='Q' type='FDD' enable='True'><Block name='A' Tx='1930,1990' /></Band>").BlockList(0)
        txOnly.BlockTxEnable = True
        Assert.False(txOnly.BlockRxEnable)
        ' TX without RX has no TDD status of its own.
        Assert.Equal(TddStatus.OFF, txOnly.BlockTDDStatus)
    End Sub

    ''' <summary>
    ''' Each case fails differently: "21x0" fails Double.Parse, a single Rx value has no second
    ''' field, "XDD" fails Enum.Parse, and a missing enable attribute is Nothing. ThrowsAny accepts
    ''' all of these exception types.
    ''' </summary>
    <Theory>
    <InlineData("<Band name='X' type='FDD' enable='True'><Block name='A' Tx='2110,21x0' /></Band>")>
    <InlineData("<Band name='X' type='FDD' enable='True'><Block name='A' Rx='1920' /></Band>")>
    <InlineData("<Band name='X' type='XDD' enable='True'><Block name='A' Tx='2110,2130' /></Band>")>
    <InlineData("<Band name='X' type='FDD'><Block name='A' Tx='2110,2130' /></Band>")>
    Public Sub BandThatCannotBeReadThrows(xml As String)
        Assert.ThrowsAny(Of Exception)(Function() Band(xml))
    End Sub

    <Fact>
    Public Sub SortOrdersBandsByTheirLowestTxOrRxFrequency()
        ' The start frequencies are 1920 for P (its Rx), 1930 for Q (its disabled Rx is skipped)
        ' and 2570 for T. T's lowest start is in its second block, so StartFreq is the minimum
        ' over all blocks, not the first block's start.
        Dim rxLowest As BandInfo = Band("<Band name='P' type='FDD' enable='True'><Block name='A' Tx='2110,2130' Rx='1920,1940' /></Band>")
        Dim txOnly As BandInfo = Band("<Band name='Q' type='FDD' enable='True'><Block name='A' Tx='1930,1990' /></Band>")
        Dim tdd As BandInfo = Band("<Band name='T' type='TDD' enable='True'><Block name='B' Tx='2595,2620' /><Block name='A' Tx='2570,2595' /></Band>")
        Dim lst As New List(Of BandInfo) From {tdd, txOnly, rxLowest}
        ' List.Sort orders the bands through BandInfo.CompareTo, which compares StartFreq.
        lst.Sort()
        Assert.Equal({"P", "Q", "T"}, lst.Select(Function(b) b.Name))
        Assert.Equal(2570, tdd.StartFreq)
    End Sub

    <Fact>
    Public Sub BlocksPosGenPlacesEveryEdgeInOrderInsideTheBox()
        For Each name In {"B20 800", "B38 2600"}
            Dim bd As BandInfo = ShippedBand(0, name)
            ' A width of 1000 gives GpMargin 5 and GpWidth 990, so the edges map linearly from 40
            ' to 990 - 40 = 950.
            bd.BlocksPosGen(1000)
            Assert.True(bd.GpWidth > 0 And bd.GpWidth + 2 * bd.GpMargin <= 1000)
            Dim xs As List(Of Double) = bd.FreqPosDic.Values.ToList()
            ' Equal edge frequencies share one dictionary key, so the count is the number of
            ' distinct edges, not two per half.
            Assert.Equal(If(name = "B20 800", 8, 3), xs.Count)
            For i = 0 To xs.Count - 1
                ' Every x lies between 40 and 950, well inside 1 to 989.
                Assert.InRange(xs(i), 1, bd.GpWidth - 1)
                ' The keys are sorted and the slope is positive, so positions must rise strictly.
                If i > 0 Then Assert.True(xs(i) > xs(i - 1))
            Next
            For Each bk In bd.BlockList
                For Each half In {bk.TxBand, bk.RxBand}
                    Assert.Equal(bd.FreqPosDic(half.StartFreq), half.StartPos)
                    Assert.Equal(half.StopPos - half.StartPos, half.Width)
                    Assert.True(half.Width > 0)
                Next
                ' TDD halves have the same frequencies, so they get the same dictionary positions.
                If bd.Type = BandType.TDD Then Assert.Equal({bk.TxBand.StartPos, bk.TxBand.StopPos}, {bk.RxBand.StartPos, bk.RxBand.StopPos})
            Next
        Next
    End Sub

    <Fact>
    Public Sub ClearUnselectsEveryBlockAndNotifies()
        Dim fdd As BandInfo = ShippedBand(0, "B1 2100"), tdd As BandInfo = ShippedBand(0, "B38 2600")
        Dim changed As New List(Of String)
        fdd.BlockList(0).BlockTxEnable = True
        fdd.BlockList(1).BlockRxEnable = True
        tdd.BlockList(0).BlockTDDStatus = TddStatus.TXRX
        tdd.BlockList(1).BlockTDDStatus = TddStatus.RX
        ' The handlers are attached only after setup, so the list records only the notifications
        ' raised by Clear.
        For Each bk In fdd.BlockList.Concat(tdd.BlockList)
            AddHandler bk.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)
        Next
        fdd.Clear()
        tdd.Clear()
        For Each bk In fdd.BlockList.Concat(tdd.BlockList)
            Assert.False(bk.BlockTxEnable Or bk.BlockRxEnable)
            Assert.Equal(TddStatus.OFF, bk.BlockTDDStatus)
        Next
        Assert.Contains(NameOf(BlockInfo.BlockTxEnable), changed)
        Assert.Contains(NameOf(BlockInfo.BlockRxEnable), changed)
        Assert.Contains(NameOf(BlockInfo.BlockTDDStatus), changed)
    End Sub
End Class
