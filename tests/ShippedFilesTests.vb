Imports System.IO
Imports System.Xml
Imports Universal_PIM_Calculator
Imports Xunit

Public Class ShippedFilesTests
    ''' <summary>
    ''' Loads the named file from the test output folder; the Boolean that Load returns is ignored
    ''' here.
    ''' </summary>
    Friend Shared Function LoadShipped(name As String) As XmlDocumentEncrypt
        Dim xdf As New XmlDocumentEncrypt()
        xdf.Load(Path.Combine(AppContext.BaseDirectory, name))
        Return xdf
    End Function

    ''' <summary>
    ''' Reads both files as MainWindow and CustWin do and builds every band as LoadGUI does.
    ''' </summary>
    <Fact>
    Public Sub DefaultAndStdBandLoadAsTheWindowLoadsThem()
        ' The root's last node holds the tabs, and each tab holds Band nodes.
        Dim tabs As XmlNodeList = LoadShipped("Default").LastChild.ChildNodes
        Assert.True(tabs.Count >= 2)
        Dim disabled As Integer = 0
        For Each tab As XmlNode In tabs
            Dim enabled As New List(Of BandInfo)
            For Each nd As XmlNode In tab.ChildNodes
                Dim b As New BandInfo(nd, tab.Attributes("name").Value)
                Assert.NotEmpty(b.BlockList)
                If b.BandEnable Then enabled.Add(b) Else disabled += 1
            Next
            ' Every tab must keep at least one enabled FDD band and one enabled TDD band. Disabled
            ' bands are only counted, over all tabs.
            Assert.Contains(enabled, Function(b) b.Type = BandType.FDD)
            Assert.Contains(enabled, Function(b) b.Type = BandType.TDD)
        Next
        Assert.True(disabled >= 1)

        Dim std As XmlNodeList = LoadShipped("StdBand").LastChild.ChildNodes
        Assert.NotEmpty(std)
        ' StdBand bands belong to no tab, so they are built with an empty group name.
        For Each nd As XmlNode In std
            Assert.NotEmpty(New BandInfo(nd, "").BlockList)
        Next
    End Sub
End Class
