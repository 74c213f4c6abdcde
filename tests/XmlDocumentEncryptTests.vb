Imports System.IO
Imports Universal_PIM_Calculator
Imports Xunit

Public Class XmlDocumentEncryptTests
    <Fact>
    Public Sub SaveWritesWhatLoadReadsBack()
        Dim plan As XmlDocumentEncrypt = ShippedFilesTests.LoadShipped("Default")
        Dim tmp As String = Path.GetTempFileName()
        Try
            ' Saves to a temp file and reloads it, so both ends of the round trip pass through
            ' XmlDocumentEncrypt.
            Assert.True(plan.Save(tmp))
            Dim back As New XmlDocumentEncrypt()
            Assert.True(back.Load(tmp))
            Assert.Equal(plan.LastChild.OuterXml, back.LastChild.OuterXml)
            ' The saved file has one line for each child of the root's last node.
            Assert.Equal(plan.LastChild.ChildNodes.Count, File.ReadAllLines(tmp).Length)
        Finally
            File.Delete(tmp)
        End Try
    End Sub
End Class
