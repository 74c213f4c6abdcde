Imports Universal_PIM_Calculator
Imports Xunit

Public Class TxRxBlockTests
    Private Shared Function Range(start As Double, [stop] As Double) As TxRxBlock
        Return New TxRxBlock With {.StartFreq = start, .StopFreq = [stop], .Enable = True}
    End Function

    <Fact>
    Public Sub ThirdOrderProductIsTheIntervalSumAndDifference()
        Dim a As TxRxBlock = Range(2150, 2170), b As TxRxBlock = Range(1805, 1830)
        ' a + a gives [4300 4340]. Subtracting b gives a start of 4300 - 1830 = 2470 and a stop of
        ' 4340 - 1805 = 2535.
        Dim imd As TxRxBlock = a + a - b
        Assert.Equal("[2470 2535]", imd.ToString())
        ' The operands stay as they were.
        Assert.Equal("[2150 2170]", a.ToString())
        Assert.Equal("[1805 1830]", b.ToString())
    End Sub

    <Fact>
    Public Sub DifferenceBelowZeroIsLeftForTheCallerToFold()
        ' The start is 1805 - 2130 = -325 and the stop is 1830 - 2110 = -280.
        Dim imd As TxRxBlock = Range(1805, 1830) - Range(2110, 2130)
        Assert.Equal(-325, imd.StartFreq)
        Assert.Equal(-280, imd.StopFreq)
    End Sub

    <Fact>
    Public Sub EqualityComparesRangesWhileListsKeepEachBlock()
        Dim a As TxRxBlock = Range(2110, 2130), same As TxRxBlock = Range(2110, 2130)
        Assert.True(a = same)
        Assert.False(a <> same)
        Assert.True(a <> Range(2110, 2135))
        Assert.False(a = Range(2105, 2130))
        ' Two blocks on one range are still two transmitters.
        Assert.DoesNotContain(same, New List(Of TxRxBlock) From {a})
    End Sub
End Class
