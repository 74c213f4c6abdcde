' Edits, in a WPF dialog, an XML document of tabs that hold bands, which in turn hold blocks with
' Tx and Rx frequency ranges stored as "start,stop". CustWin_Loaded reads XFileName into XDoc and
' reads a separate standard-band file for cbStd. The three list views then set tbIndex, bdIndex
' and bkIndex, which every handler uses to reach the node it reads or changes. New and edited
' block ranges go through FreqStrCheck and BlocksOverlapCheck before they touch the document, and
' BlockNodeSort and BandNodeSort keep blocks and bands ordered by lowest frequency. Drag and drop
' copies a band onto a tab, or a block onto a band after the same overlap checks, and only
' btnOK_Click writes XDoc back to the file.
Imports System.Xml
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class CustWin
    ''' <summary>
    ''' XDoc holds the edited document in memory; its root's last child contains the tab nodes, each
    ''' tab holds band nodes and each band holds block nodes. Nothing reaches XFileName until
    ''' btnOK_Click saves it.
    ''' </summary>
    Dim XDoc As XmlDocumentEncrypt
    Dim XFileName As String
    ''' <summary>
    ''' Selected positions at the tab, band and block levels, with -1 meaning none. Every handler
    ''' walks XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex).ChildNodes(bkIndex) with them,
    ''' so they must match the list views' current selections.
    ''' </summary>
    Dim tbIndex As Integer = -1, bdIndex As Integer = -1, bkIndex As Integer = -1
    ''' <summary>
    ''' Mouse position at the last left-button press on the band list; both PreviewMouseMove
    ''' handlers measure drag distance from it.
    ''' </summary>
    Dim StartPt As Point
    ''' <summary>
    ''' Index of the tab to select on load. The tab menu handlers keep it on the same tab when tabs
    ''' are added, removed or duplicated, and it is public so it can be read after the dialog
    ''' closes.
    ''' </summary>
    Public LoadTabIdx As Integer
    Dim StdBandFile As String

    ''' <summary>
    ''' Only stores the paths and the index; both files are read in CustWin_Loaded, not here.
    ''' </summary>
    Sub New(ByVal filename As String, tabIdx As Integer, StdFile As String)

        ' This call is required by the designer.
        InitializeComponent()
        XFileName = filename
        LoadTabIdx = tabIdx
        StdBandFile = StdFile
    End Sub

    ''' <summary>
    ''' Rebinds the tab list and clears every band and block field and list, because a previously
    ''' selected band or block may belong to a tab that no longer sits at the same index.
    ''' </summary>
    Private Sub ReflashTab()
        lvTabs.ItemsSource = XDoc.LastChild.ChildNodes
        lvTabs.SelectedIndex = -1
        bdEnable.IsChecked = False : bdName.Text = "" : bdType.Text = ""
        lvBands.ItemsSource = Nothing : lvBands.SelectedIndex = -1
        bkName.Text = "" : txbksp.Text = "" : txbkst.Text = "" : rxbksp.Text = "" : rxbkst.Text = ""
        lvBlocks.ItemsSource = Nothing : lvBlocks.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Shows the bands of the tab at tbIndex and clears the band and block fields below it. It
    ''' needs tbIndex &gt;= 0, and it sorts the bands by lowest block frequency only when there are
    ''' at least two.
    ''' </summary>
    Private Sub ReflashBand()
        bdEnable.IsChecked = False : bdName.Text = "" : bdType.Text = ""
        If XDoc.LastChild.ChildNodes(tbIndex).ChildNodes.Count > 1 Then BandNodeSort(XDoc.LastChild.ChildNodes(tbIndex))
        lvBands.ItemsSource = XDoc.LastChild.ChildNodes(tbIndex).ChildNodes
        lvBands.SelectedIndex = -1
        bkName.Text = "" : txbksp.Text = "" : txbkst.Text = "" : rxbksp.Text = "" : rxbkst.Text = ""
        lvBlocks.ItemsSource = Nothing : lvBlocks.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Shows the blocks of the band at bdIndex and clears the block fields; tbIndex and bdIndex
    ''' must both be valid.
    ''' </summary>
    Private Sub ReflashBlock()
        bkName.Text = "" : txbksp.Text = "" : txbkst.Text = "" : rxbksp.Text = "" : rxbkst.Text = ""
        lvBlocks.ItemsSource = XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex).ChildNodes
        lvBlocks.SelectedIndex = -1
        ' Setting each column's Width to its ActualWidth and then to NaN makes the GridView size
        ' the column to the new rows again instead of keeping the old width.
        For Each xgvc As GridViewColumn In CType(lvBlocks.View, GridView).Columns
            xgvc.Width = xgvc.ActualWidth
            xgvc.Width = Double.NaN
        Next
    End Sub

    Private Sub CustWin_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        ' Without the standard-band file, the dialog closes with DialogResult False before
        ' XFileName is read.
        If Not My.Computer.FileSystem.FileExists(StdBandFile) Then
            MsgBox(String.Format("The file '{0}' is missing!", StdBandFile), MsgBoxStyle.Exclamation)
            DialogResult = False : Close()
            Exit Sub
        End If
        ' ReflashTab sets the tab selection to -1, so it has to run first; selecting LoadTabIdx
        ' afterwards is then a real change of selection.
        XDoc = New XmlDocumentEncrypt : XDoc.Load(XFileName) : ReflashTab() : lvTabs.SelectedIndex = LoadTabIdx
        ' Standard bands live in their own document; cbStd_SelectionChanged imports one into XDoc
        ' when it is picked.
        Dim xmlStd As New XmlDocumentEncrypt : xmlStd.Load(StdBandFile)
        cbStd.ItemsSource = xmlStd.LastChild.ChildNodes : cbStd.SelectedIndex = -1 : cbStd.ToolTip = "Select Standard Band"

        Dim columns As GridViewColumnCollection = CType(lvBands.View, GridView).Columns
        ' The first column takes the width the other two leave, less 30: a 400-wide list with
        ' columns of 100 and 80 gives it 190.
        columns(0).Width = lvBands.ActualWidth - columns(1).ActualWidth - columns(2).ActualWidth - 30
        ' The start handlers are attached in code so that lvBlocks_SelectionChanged can detach
        ' them while it fills the fields.
        AddHandler txbkst.TextChanged, AddressOf txbkst_TextChanged
        AddHandler txbksp.TextChanged, AddressOf txbksp_TextChanged
    End Sub

    Private Sub lvTabs_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' A selection of -1, as set by ReflashTab, is stored but shows nothing.
        tbIndex = lvTabs.SelectedIndex
        If tbIndex >= 0 Then
            ReflashBand()
        End If
    End Sub

    Private Sub lvBands_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        bdIndex = lvBands.SelectedIndex
        If bdIndex >= 0 Then
            ReflashBlock()
            ' show thie band attribute
            Dim bdnd As XmlNode = XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex)
            bdName.Text = bdnd.Attributes("name").Value : bdType.Text = bdnd.Attributes("type").Value
            ' The enable attribute holds a Boolean as text, in the form written by
            ' IsChecked.ToString in AddBand_Click and EditBand_Click.
            bdEnable.IsChecked = Convert.ToBoolean(bdnd.Attributes("enable").Value)
            ' ReflashBlock has already cleared the block fields, so for a TDD band only the Tx
            ' pair can be filled, and AddBlock_Click and EditBlock_Click then see just that pair.
            If bdType.Text = "TDD" Then
                rxbksp.Text = "" : rxbkst.Text = "" : GpRx.Visibility = Visibility.Hidden
            Else
                GpRx.Visibility = Visibility.Visible
            End If
        End If
    End Sub

    Private Sub lvBlocks_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        bkIndex = lvBlocks.SelectedIndex
        If bkIndex >= 0 Then
            ' Without detaching, filling txbkst and txbksp below would run the TextChanged
            ' handlers, which rewrite the Rx fields from the stored Tx-to-Rx offset.
            RemoveHandler txbkst.TextChanged, AddressOf txbkst_TextChanged 'will make value change to rx if rx != 0
            RemoveHandler txbksp.TextChanged, AddressOf txbksp_TextChanged

            Dim bknd As XmlNode = XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex).ChildNodes(bkIndex)
            bkName.Text = bknd.Attributes("name").Value
            ' show this block attribute
            Dim FreqAry As String()
            If Not bknd.Attributes("Tx") Is Nothing Then
                ' Element 0 of the stored "start,stop" goes to txbkst and element 1 to txbksp, so
                ' a stored "1920,1980" shows 1920 and 1980.
                FreqAry = bknd.Attributes("Tx").Value.Split(","c) : txbksp.Text = FreqAry(1) : txbkst.Text = FreqAry(0)
            Else
                txbksp.Text = "" : txbkst.Text = ""
            End If
            If Not bknd.Attributes("Rx") Is Nothing Then
                FreqAry = bknd.Attributes("Rx").Value.Split(","c) : rxbksp.Text = FreqAry(1) : rxbkst.Text = FreqAry(0)
            Else
                rxbksp.Text = "" : rxbkst.Text = ""
            End If

            AddHandler txbkst.TextChanged, AddressOf txbkst_TextChanged
            AddHandler txbksp.TextChanged, AddressOf txbksp_TextChanged
        End If
    End Sub

    Private Sub AddBand_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' The new band is appended unsorted; it moves into order at the next ReflashBand. It needs
        ' a selected tab.
        If tbIndex >= 0 And bdName.Text <> "" And bdType.Text <> "" Then
            Dim bdnd As XmlNode = XDoc.CreateElement("Band") : Dim att As XmlAttribute
            att = XDoc.CreateAttribute("name") : att.Value = bdName.Text : bdnd.Attributes.Append(att)
            att = XDoc.CreateAttribute("type") : att.Value = bdType.Text : bdnd.Attributes.Append(att)
            att = XDoc.CreateAttribute("enable") : att.Value = bdEnable.IsChecked.ToString() : bdnd.Attributes.Append(att)
            ' insert new band after last band
            XDoc.LastChild.ChildNodes(tbIndex).AppendChild(bdnd)
            ' Rebinding the list shows the new band, and selecting the last item selects it
            ' because it was appended at the end.
            lvBands.ItemsSource = XDoc.LastChild.ChildNodes(tbIndex).ChildNodes
            lvBands.SelectedIndex = lvBands.Items.Count - 1
            lvBands.ScrollIntoView(lvBands.Items(lvBands.SelectedIndex))
        End If
    End Sub

    ''' <summary>
    ''' Writes the band fields back into the selected band node in place, and rebinding ItemsSource
    ''' refreshes the displayed attributes. Band order depends only on block frequencies, so no
    ''' re-sort is needed.
    ''' </summary>
    Private Sub EditBand_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If bdIndex >= 0 Then
            Dim bdnd As XmlNode = XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex)
            bdnd.Attributes("name").Value = bdName.Text : bdnd.Attributes("type").Value = bdType.Text
            bdnd.Attributes("enable").Value = bdEnable.IsChecked.ToString()
            ' Switching a band to TDD only clears the Rx fields on screen; Rx attributes already
            ' stored on its blocks stay until each block is edited.
            If bdType.Text = "TDD" Then
                rxbksp.Text = "" : rxbkst.Text = "" : GpRx.Visibility = Visibility.Hidden
            Else
                GpRx.Visibility = Visibility.Visible
            End If
            lvBands.ItemsSource = XDoc.LastChild.ChildNodes(tbIndex).ChildNodes
        End If
    End Sub

    Private Sub DelBand_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If bdIndex >= 0 Then
            Dim bdnd As XmlNode = XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex)
            Dim bdName = bdnd.Attributes("name").Value
            ' Only a No answer keeps the band; ReflashBand then re-sorts the rest and clears the
            ' band and block selections.
            If MsgBox(String.Format("Do you want to delete Band '{0}'?", bdName), MsgBoxStyle.YesNo, "Delete Band") <> MsgBoxResult.No Then
                XDoc.LastChild.ChildNodes(tbIndex).RemoveChild(bdnd)
                ReflashBand()
            End If
        End If
    End Sub

    Private Sub AddBlock_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' A band must be selected, and at least one complete pair is needed, either Tx start and
        ' stop or Rx start and stop.
        If bdIndex >= 0 And Not ((txbkst.Text = "" Or txbksp.Text = "") And (rxbkst.Text = "" Or rxbksp.Text = "")) Then
            Dim bknd As XmlNode = XDoc.CreateElement("Block") : Dim att As XmlAttribute
            att = XDoc.CreateAttribute("name") : att.Value = bkName.Text : bknd.Attributes.Append(att)
            Dim FreqAry() As Double
            ' Each complete pair is parsed, ordered and checked against every Tx and Rx range
            ' already in the band. Any failure leaves before the block is appended, after
            ' FreqStrCheck or BlocksOverlapCheck has shown the reason.
            If Not (txbkst.Text = "" Or txbksp.Text = "") Then
                FreqAry = FreqStrCheck(txbkst.Text, txbksp.Text)
                If Not BlocksOverlapCheck(XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex), FreqAry) Then Exit Sub
                att = XDoc.CreateAttribute("Tx")
                ' en-US formatting keeps the decimal separator a point, so the comma between start
                ' and stop is the only comma Split(","c) meets when the value is read back.
                att.Value = String.Format("{0},{1}", FreqAry(0).ToString(CultureInfo.CreateSpecificCulture("en-US")), FreqAry(1).ToString(CultureInfo.CreateSpecificCulture("en-US")))
                bknd.Attributes.Append(att)
            End If
            If Not (rxbkst.Text = "" Or rxbksp.Text = "") Then
                FreqAry = FreqStrCheck(rxbkst.Text, rxbksp.Text)
                If Not BlocksOverlapCheck(XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex), FreqAry) Then Exit Sub
                att = XDoc.CreateAttribute("Rx")
                att.Value = String.Format("{0},{1}", FreqAry(0).ToString(CultureInfo.CreateSpecificCulture("en-US")), FreqAry(1).ToString(CultureInfo.CreateSpecificCulture("en-US")))
                bknd.Attributes.Append(att)
            End If
            ' After BlockNodeSort the band's children are clones of the old ones, so the new block
            ' is found again by its attribute text through FindNode rather than by reference.
            XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex).AppendChild(bknd)
            BlockNodeSort(XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex))
            lvBlocks.ItemsSource = XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex).ChildNodes
            lvBlocks.SelectedIndex = FindNode(XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex).ChildNodes, bknd)
            lvBlocks.ScrollIntoView(lvBlocks.Items(lvBlocks.SelectedIndex))
        End If
    End Sub
    ''' <summary>
    ''' Returns the position of the first node in ndlist whose XbkName text equals that of nd, or -1
    ''' when the list is empty or nothing matches. Comparing text instead of references lets callers
    ''' find a block after BlockNodeSort has replaced every child with a clone.
    ''' </summary>
    Private Function FindNode(ndlist As XmlNodeList, nd As XmlNode) As Integer
        If ndlist.Count = 0 Then
            Return -1
        Else
            For i As Integer = 0 To ndlist.Count - 1
                If XbkName(nd) = XbkName(ndlist(i)) Then
                    Return i
                End If
            Next
            Return -1
        End If
    End Function
    Private Sub EditBlock_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If Not bkIndex < 0 Then
            ' Nothing is saved unless at least one complete start/stop pair is present.
            If (txbkst.Text = "" Or txbksp.Text = "") And (rxbkst.Text = "" Or rxbksp.Text = "") Then
                Exit Sub
            End If
            Dim bknd As XmlNode = XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex).ChildNodes(bkIndex)
            Dim att As XmlAttribute

            ' The edit is made on a copy that replaces the block only after every check passes, so
            ' an early exit leaves the document unchanged.
            Dim bknd_edit As XmlNode = bknd.Clone()
            ' bd_copy is the band without the block being edited, so the new ranges are checked
            ' against the other blocks only and not against this block's own old ranges.
            Dim bd_copy As XmlNode = XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex).Clone()
            bd_copy.RemoveChild(bd_copy.ChildNodes(bkIndex))

            bknd_edit.Attributes("name").Value = bkName.Text
            ' add tx
            If Not (txbkst.Text = "" Or txbksp.Text = "") Then
                Dim FreqAry() As Double = FreqStrCheck(txbkst.Text, txbksp.Text)
                If Not BlocksOverlapCheck(bd_copy, FreqAry) Then Exit Sub
                att = bknd_edit.Attributes("Tx")
                If att Is Nothing Then
                    att = XDoc.CreateAttribute("Tx") : att.Value = String.Format("{0},{1}", FreqAry(0).ToString(CultureInfo.CreateSpecificCulture("en-US")), FreqAry(1).ToString(CultureInfo.CreateSpecificCulture("en-US"))) : bknd_edit.Attributes.Append(att)
                Else
                    bknd_edit.Attributes("Tx").Value = String.Format("{0},{1}", FreqAry(0).ToString(CultureInfo.CreateSpecificCulture("en-US")), FreqAry(1).ToString(CultureInfo.CreateSpecificCulture("en-US")))
                End If
            Else
                ' An incomplete or empty Tx pair removes any stored Tx range from the block.
                att = bknd_edit.Attributes("Tx") : If Not att Is Nothing Then bknd_edit.Attributes.Remove(att)
            End If
            ' add Rx
            If Not (rxbkst.Text = "" Or rxbksp.Text = "") Then
                Dim FreqAry() As Double = FreqStrCheck(rxbkst.Text, rxbksp.Text)
                If Not BlocksOverlapCheck(bd_copy, FreqAry) Then Exit Sub
                att = bknd_edit.Attributes("Rx")
                If att Is Nothing Then
                    att = XDoc.CreateAttribute("Rx") : att.Value = String.Format("{0},{1}", FreqAry(0).ToString(CultureInfo.CreateSpecificCulture("en-US")), FreqAry(1).ToString(CultureInfo.CreateSpecificCulture("en-US"))) : bknd_edit.Attributes.Append(att)
                Else
                    bknd_edit.Attributes("Rx").Value = String.Format("{0},{1}", FreqAry(0).ToString(CultureInfo.CreateSpecificCulture("en-US")), FreqAry(1).ToString(CultureInfo.CreateSpecificCulture("en-US")))
                End If
            Else
                att = bknd_edit.Attributes("Rx") : If Not att Is Nothing Then bknd_edit.Attributes.Remove(att)
            End If
            ' The edited copy enters the document only here, after every check has passed.
            bknd.ParentNode.ReplaceChild(bknd_edit, bknd) : bknd = bknd_edit
            BlockNodeSort(XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex))
            lvBlocks.ItemsSource = XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex).ChildNodes
            lvBlocks.SelectedIndex = FindNode(XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex).ChildNodes, bknd)
            lvBlocks.ScrollIntoView(lvBlocks.Items(lvBlocks.SelectedIndex))
        End If
    End Sub

    Private Sub DelBlock_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If bkIndex >= 0 Then
            Dim bknd As XmlNode = XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex).ChildNodes(bkIndex)
            Dim bkName = bknd.Attributes("name").Value
            ' Only a No answer keeps the block; ReflashBlock rebinds the band's remaining blocks
            ' and clears the block fields.
            If MsgBox(String.Format("Do you want to delete Block '{0}'?", bkName), MsgBoxStyle.YesNo, "Delete Block") <> MsgBoxResult.No Then
                XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex).RemoveChild(bknd)
                ReflashBlock()
            End If

        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Writes the in-memory document back to the file it was loaded from, and DialogResult True
        ' tells the opener that the edits were saved.
        XDoc.Save(XFileName) : DialogResult = True
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Edits exist only in XDoc, so closing without saving discards them.
        DialogResult = False
    End Sub

    ''' <summary>
    ''' Orders a band's blocks by ascending lowest frequency. It maps each cloned child's lowest
    ''' frequency to that clone, sorts the frequencies, and replaces child i of the real band with
    ''' the clone for the i-th frequency, so blocks starting at 1920 and 1710 become 1710 first,
    ''' 1920 second. The keys stay distinct while BlocksOverlapCheck keeps blocks' ranges apart,
    ''' because two non-overlapping ranges of nonzero span never share a start.
    ''' </summary>
    Private Sub BlockNodeSort(bdnd As Xml.XmlNode)
        Dim nd As XmlNode = bdnd.Clone
        Dim NodeByFreq As New Dictionary(Of Double, XmlNode)
        Dim FreqLst As New List(Of Double)
        For i As Integer = 0 To nd.ChildNodes.Count - 1
            Dim minFreq As Double = findMinFreqInBkNode(nd.ChildNodes(i))
            NodeByFreq.Add(minFreq, nd.ChildNodes(i)) : FreqLst.Add(minFreq)
        Next
        FreqLst.Sort()
        For i As Integer = 0 To FreqLst.Count - 1
            bdnd.ReplaceChild(NodeByFreq(FreqLst(i)), bdnd.ChildNodes(i))
        Next
    End Sub

    ''' <summary>
    ''' Returns the lower of the Tx and Rx start values, or -1 when the block has neither. Tx
    ''' "1920,1980" with Rx "2110,2170" gives 1920.
    ''' </summary>
    Private Function findMinFreqInBkNode(nd As XmlNode) As Double
        Dim MinFreq As Double = -1
        With nd
            Dim att As XmlAttribute = .Attributes("Tx")
            If Not att Is Nothing Then MinFreq = Convert.ToDouble(att.Value.Split(","c)(0), CultureInfo.CreateSpecificCulture("en-US"))
            att = .Attributes("Rx")
            If Not att Is Nothing Then
                Dim rxFreq As Double = Convert.ToDouble(att.Value.Split(","c)(0), CultureInfo.CreateSpecificCulture("en-US"))
                ' -1 marks that no Tx start was read, so the Rx start is taken as it is.
                If MinFreq = -1 Then MinFreq = rxFreq Else MinFreq = Math.Min(MinFreq, rxFreq)
            End If
        End With
        Return MinFreq
    End Function

    ''' <summary>
    ''' Lowest block start across a band, used as the band's sort key. A band with no blocks gives 0
    ''' and so sorts before every band whose blocks have positive starts.
    ''' </summary>
    Private Function findMinFreqInBdNode(nd As XmlNode) As Double
        Dim MinFreq As Double = 0
        For i As Integer = 0 To nd.ChildNodes.Count - 1
            If i = 0 Then
                MinFreq = findMinFreqInBkNode(nd.ChildNodes(i))
            Else
                MinFreq = Math.Min(MinFreq, findMinFreqInBkNode(nd.ChildNodes(i)))
            End If
        Next
        Return MinFreq
    End Function

    ''' <summary>
    ''' Bubble sort of a tab's bands by findMinFreqInBdNode: after pass j the j+1 largest keys sit
    ''' at the end, so each pass stops one place earlier. Keys are recomputed for every comparison,
    ''' and out-of-order neighbours are swapped by replacing each with a clone of the other, so band
    ''' nodes are new objects after a swap.
    ''' </summary>
    Private Sub BandNodeSort(tbnd As XmlNode)
        For j As Integer = 0 To tbnd.ChildNodes.Count - 2
            For i As Integer = 0 To tbnd.ChildNodes.Count - 2 - j
                If findMinFreqInBdNode(tbnd.ChildNodes(i)) > findMinFreqInBdNode(tbnd.ChildNodes(i + 1)) Then
                    ' Both clones are taken before the first ReplaceChild, which removes the node
                    ' at position i.
                    Dim nd1 As XmlNode = tbnd.ChildNodes(i).Clone
                    Dim nd2 As XmlNode = tbnd.ChildNodes(i + 1).Clone
                    tbnd.ReplaceChild(nd2, tbnd.ChildNodes(i)) : tbnd.ReplaceChild(nd1, tbnd.ChildNodes(i + 1))
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Parses start and stop with en-US rules and returns them in ascending order. Text that
    ''' doesn't parse or isn't above zero, or a zero span, shows a message and returns Nothing.
    ''' Inputs "1980" and "1920" return {1920, 1980}.
    ''' </summary>
    Private Function FreqStrCheck(st As String, sp As String) As Double()
        Dim startFreq, stopFreq As Double
        Try
            ' Throwing inside the Try sends a non-positive value to the same message as unparsable
            ' text.
            startFreq = Convert.ToDouble(st, CultureInfo.CreateSpecificCulture("en-US")) : If startFreq <= 0 Then Throw New Exception
        Catch ex As Exception
            MsgBox(String.Format("{0} is not valid frequency!", st), MsgBoxStyle.Information) : Return Nothing
        End Try
        Try
            stopFreq = Convert.ToDouble(sp, CultureInfo.CreateSpecificCulture("en-US")) : If stopFreq <= 0 Then Throw New Exception
        Catch ex As Exception
            MsgBox(String.Format("{0} is not valid frequency!", sp), MsgBoxStyle.Information) : Return Nothing
        End Try
        If stopFreq = startFreq Then
            MsgBox(String.Format("Span of Range '{0}~{1}' is zero!", startFreq, stopFreq), MsgBoxStyle.Information) : Return Nothing
        ElseIf stopFreq < startFreq Then
            Dim tmpd As Double = stopFreq : stopFreq = startFreq : startFreq = tmpd
        End If
        Return New Double() {startFreq, stopFreq}
    End Function

    ''' <summary>
    ''' Returns True when the range Freqs is clear of every Tx and Rx range of the blocks under nd.
    ''' It returns False with a message on the first overlap, and False without one when Freqs is
    ''' Nothing, so a failed FreqStrCheck stops the caller after only its own message.
    ''' </summary>
    Private Function BlocksOverlapCheck(nd As XmlNode, Freqs As Double()) As Boolean
        If Freqs Is Nothing Then Return False
        Dim Start As Double = Freqs(0), Stop_r As Double = Freqs(1)
        For Each bknd As Xml.XmlNode In nd.ChildNodes
            Dim TRxFreqs As String() = Nothing
            Dim att As Xml.XmlAttribute = bknd.Attributes("Tx")
            If Not att Is Nothing Then
                TRxFreqs = att.Value.Split(","c)
                Dim TxStart As Double = Convert.ToDouble(TRxFreqs(0), CultureInfo.CreateSpecificCulture("en-US")), TxStop As Double = Convert.ToDouble(TRxFreqs(1), CultureInfo.CreateSpecificCulture("en-US"))
                ' Ranges that only touch count as clear: an existing 1920~1980 against a new
                ' 1980~2000 has TxStop 1980 <= Start 1980, so no overlap is reported.
                If Not (TxStart >= Stop_r Or TxStop <= Start) Then
                    MsgBox(String.Format("Range '{0}~{1}' and Range '{2}~{3}' overlap!", Start, Stop_r, TxStart, TxStop), MsgBoxStyle.Information) : Return False
                End If
            End If
            att = bknd.Attributes("Rx")
            If Not att Is Nothing Then
                TRxFreqs = att.Value.Split(","c)
                Dim RxStart As Double = Convert.ToDouble(TRxFreqs(0), CultureInfo.CreateSpecificCulture("en-US")), RxStop As Double = Convert.ToDouble(TRxFreqs(1), CultureInfo.CreateSpecificCulture("en-US"))
                If Not (RxStart >= Stop_r Or RxStop <= Start) Then
                    MsgBox(String.Format("Range '{0}~{1}' and Range '{2}~{3}' overlap!", Start, Stop_r, RxStart, RxStop), MsgBoxStyle.Information) : Return False
                End If
            End If
        Next
        Return True
    End Function
#Region "drag/drop"
    ''' <summary>
    ''' Flips the selected band's enable attribute, mirrors it in bdEnable, and rebinds the list to
    ''' show it.
    ''' </summary>
    Private Sub lvBands_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If Not bdIndex < 0 Then
            Dim bdnd As XmlNode = XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex)
            Dim bandEnable As Boolean = Convert.ToBoolean(bdnd.Attributes("enable").Value)
            bdEnable.IsChecked = Not bandEnable
            bdnd.Attributes("enable").Value = bdEnable.IsChecked.ToString
            lvBands.ItemsSource = XDoc.LastChild.ChildNodes(tbIndex).ChildNodes
        End If
    End Sub

    Private Sub lvTabs_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If tbIndex >= 0 AndAlso e.ChangedButton = Input.MouseButton.Left Then
            Dim tabAtt As XmlAttribute = XDoc.LastChild.ChildNodes(tbIndex).Attributes("name")
            ' InputBox returns an empty string when cancelled, so an empty result leaves the name
            ' unchanged.
            Dim newName As String = InputBox("Please enter new tab name:", "Change Tab name", tabAtt.Value)
            If newName <> "" Then
                tabAtt.Value = newName : lvTabs.ItemsSource = XDoc.LastChild.ChildNodes
            End If
        End If
    End Sub

    Private Sub lvBands_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' get start point when left button down
        StartPt = e.GetPosition(Nothing)
    End Sub

    Private Sub lvBands_PreviewMouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs)
        ' No drag starts without a selected band and the left button held, or when the move began
        ' on a Thumb such as a column resize grip.
        If Not (bdIndex < 0 Or Not e.LeftButton = MouseButtonState.Pressed Or TypeOf e.OriginalSource Is System.Windows.Controls.Primitives.Thumb) Then
            Dim diff As Vector = (e.GetPosition(Nothing) - StartPt)
            If (Math.Abs(diff.X) > SystemParameters.MinimumHorizontalDragDistance) Or (Math.Abs(diff.Y) > SystemParameters.MinimumVerticalDragDistance) Then
                ' The payload is a clone of the selected band, so the drop appends a copy and the
                ' original stays in place.
                Dim data As DataObject = New DataObject("banddata", XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex).Clone)
                DragDrop.DoDragDrop(e.OriginalSource, data, DragDropEffects.Copy)
            End If
        End If
    End Sub

    Private Sub lvTabs_Drop(sender As Object, e As System.Windows.DragEventArgs)
        Dim lv As ListView = TryCast(e.Source, ListView)
        If Not lv Is Nothing Then
            Dim item As ListViewItem = CType(lv.ContainerFromElement(e.OriginalSource), ListViewItem)
            ' As in DragEnter, only band data dropped on an existing tab is taken.
            If (item Is Nothing) Or Not e.Data.GetDataPresent("banddata") Then Exit Sub
            ' i is the target tab's position, which matches its index under XDoc.LastChild because
            ' lvTabs is bound to those child nodes.
            Dim i As Integer = lv.ItemContainerGenerator.IndexFromContainer(item)
            Dim bdnd As XmlNode = CType(e.Data.GetData("banddata"), Xml.XmlNode)
            Dim sBdNm As String = bdnd.Attributes("name").Value, sTbNm = XDoc.LastChild.ChildNodes(i).Attributes("name").Value
            If MsgBox(String.Format("Copy Band '{0}'", sBdNm) & vbCrLf & _
                      String.Format("To Tab '{0}'", sTbNm), MsgBoxStyle.YesNo, "Copy Band") <> MsgBoxResult.No Then
                ' The clone already belongs to XDoc, so it is appended without ImportNode. The
                ' band list is re-sorted and refreshed only when the target is the tab on show.
                XDoc.LastChild.ChildNodes(i).AppendChild(bdnd)
                If i = tbIndex Then
                    BandNodeSort(XDoc.LastChild.ChildNodes(tbIndex))
                    lvBands.ItemsSource = XDoc.LastChild.ChildNodes(tbIndex).ChildNodes
                End If
            End If
        End If
    End Sub
    Private Sub lvTabs_DragEnter(sender As Object, e As System.Windows.DragEventArgs)
        Dim lv As ListView = TryCast(e.Source, ListView)
        If Not lv Is Nothing Then
            Dim item As ListViewItem = CType(lv.ContainerFromElement(e.OriginalSource), ListViewItem)
            ' Sets only the cursor effect; lvTabs_Drop repeats the same test before copying.
            If (item Is Nothing) Or Not e.Data.GetDataPresent("banddata") Then
                e.Effects = DragDropEffects.None
            Else
                e.Effects = DragDropEffects.Copy
            End If
        End If
    End Sub

    Private Sub lvBands_DragEnter(sender As Object, e As System.Windows.DragEventArgs)
        Dim lv As ListView = TryCast(e.Source, ListView)
        If Not lv Is Nothing Then
            Dim item As ListViewItem = CType(lv.ContainerFromElement(e.OriginalSource), ListViewItem)
            ' Accepts only block data held over an existing band row.
            If (item Is Nothing) Or Not e.Data.GetDataPresent("blockdata") Then
                e.Effects = DragDropEffects.None
            Else
                e.Effects = DragDropEffects.Copy
            End If
        End If
    End Sub

    ''' <summary>
    ''' Joins every attribute as "name: value" in document order, for example "name: B1, Tx:
    ''' 1920,1980". It is the prompt text for a block copy and the identity that FindNode compares.
    ''' </summary>
    Private Function XbkName(bknd As Xml.XmlNode) As String
        Dim tmp(bknd.Attributes.Count - 1) As String
        For i As Integer = 0 To bknd.Attributes.Count - 1
            Dim att As XmlAttribute = bknd.Attributes(i)
            tmp(i) = String.Format("{0}: {1}", att.Name, att.Value)
        Next
        Return String.Join(", ", tmp)
    End Function
    Private Sub lvBands_Drop(sender As Object, e As System.Windows.DragEventArgs)
        Dim lv As ListView = TryCast(e.Source, ListView)
        If Not lv Is Nothing Then
            Dim item As ListViewItem = CType(lv.ContainerFromElement(e.OriginalSource), ListViewItem)
            ' As in DragEnter, only block data dropped on an existing band is taken.
            If (item Is Nothing) Or Not e.Data.GetDataPresent("blockdata") Then Exit Sub
            Dim i As Integer = lv.ItemContainerGenerator.IndexFromContainer(item)
            ' Dragged blocks come from the band at bdIndex, so dropping one on that same band does
            ' nothing.
            If Not i = bdIndex Then
                Dim bknd As XmlNode = CType(e.Data.GetData("blockdata"), Xml.XmlNode)
                Dim sBdNm = XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(i).Attributes("name").Value
                If MsgBox(String.Format("Copy Block '{0}'", XbkName(bknd)) & vbCrLf & _
                          String.Format("To Band '{0}'", sBdNm), MsgBoxStyle.YesNo, "Copy Block") <> MsgBoxResult.No Then
                    With bknd
                        Dim att As XmlAttribute = .Attributes("Tx")
                        If Not att Is Nothing Then
                            Dim TxFreqs As String() = att.Value.Split(","c)
                            ' Stored ranges go through FreqStrCheck again so they reach
                            ' BlocksOverlapCheck as ordered numbers. Any failure leaves before the
                            ' block is appended.
                            If Not BlocksOverlapCheck(XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(i), FreqStrCheck(TxFreqs(0), TxFreqs(1))) Then Exit Sub
                        End If
                        att = .Attributes("Rx")
                        If Not att Is Nothing Then
                            Dim RxFreqs As String() = att.Value.Split(","c)
                            If Not BlocksOverlapCheck(XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(i), FreqStrCheck(RxFreqs(0), RxFreqs(1))) Then Exit Sub
                        End If
                    End With
                    ' Only the target band is re-sorted; lvBlocks still shows the band at bdIndex,
                    ' which this drop never changes.
                    XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(i).AppendChild(bknd)
                    BlockNodeSort(XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(i))
                End If
            End If
        End If
    End Sub

    Private Sub lvBlocks_PreviewMouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs)
        If Not (bkIndex < 0 Or Not e.LeftButton = MouseButtonState.Pressed Or TypeOf e.OriginalSource Is System.Windows.Controls.Primitives.Thumb) Then
            Dim diff As Vector = (e.GetPosition(Nothing) - StartPt)
            If (Math.Abs(diff.X) > SystemParameters.MinimumHorizontalDragDistance) Or (Math.Abs(diff.Y) > SystemParameters.MinimumVerticalDragDistance) Then
                ' Drags a clone of the selected block under the "blockdata" format that
                ' lvBands_DragEnter and lvBands_Drop look for.
                Dim data As DataObject = New DataObject("blockdata", XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex).ChildNodes(bkIndex).Clone)
                DragDrop.DoDragDrop(e.OriginalSource, data, DragDropEffects.Copy)
            End If
        End If
    End Sub
#End Region
    Private Sub cbStd_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If Not (tbIndex < 0 Or cbStd.SelectedIndex < 0) Then
            Dim cb As ComboBox = TryCast(sender, ComboBox)
            If Not cb Is Nothing Then
                Dim nd As XmlNode = TryCast(cb.SelectedItem, XmlNode)
                If Not nd Is Nothing Then
                    ' ImportNode with deep set makes a copy owned by XDoc, since a node of the
                    ' separate standard document can't be appended to XDoc directly.
                    Dim impNd As XmlNode = XDoc.ImportNode(nd, True)
                    XDoc.LastChild.ChildNodes(tbIndex).AppendChild(impNd)
                    lvBands.ItemsSource = XDoc.LastChild.ChildNodes(tbIndex).ChildNodes
                    lvBands.SelectedIndex = lvBands.Items.Count - 1
                    lvBands.ScrollIntoView(lvBands.Items(lvBands.SelectedIndex))
                    ' Resetting to -1 lets the same standard band be picked again; the
                    ' SelectionChanged this raises stops at the SelectedIndex < 0 test.
                    cbStd.SelectedIndex = -1
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' While a block with both Tx and Rx is selected, a new Tx stop moves the Rx stop by the
    ''' block's stored offset. Stored Tx "1920,1980" and Rx "2110,2170" give 190, so typing 1985
    ''' sets rxbksp to 2175. The offset comes from the stored block rather than the fields, so it
    ''' stays fixed until the block is saved. Unparsable text, a result below zero or a zero offset
    ''' leaves rxbksp as it is.
    ''' </summary>
    Private Sub txbksp_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        If Not (txbksp.Text = "") AndAlso bkIndex >= 0 AndAlso XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex).ChildNodes.Count <> 0 Then
            Dim deltaTR As Double = 0, newTx As Double
            With XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex).ChildNodes(bkIndex)
                If Not (.Attributes("Tx") Is Nothing Or .Attributes("Rx") Is Nothing) Then
                    Dim storedTx As Double = Convert.ToDouble(.Attributes("Tx").Value.Split(","c)(1), CultureInfo.CreateSpecificCulture("en-US"))
                    Dim storedRx As Double = Convert.ToDouble(.Attributes("Rx").Value.Split(","c)(1), CultureInfo.CreateSpecificCulture("en-US"))
                    deltaTR = storedRx - storedTx
                    If deltaTR <> 0 Then
                        Try
                            newTx = Convert.ToDouble(txbksp.Text, CultureInfo.CreateSpecificCulture("en-US")) : If newTx + deltaTR < 0 Then Exit Sub
                        Catch ex As Exception
                            Exit Sub
                        End Try
                        rxbksp.Text = (newTx + deltaTR).ToString(CultureInfo.CreateSpecificCulture("en-US"))
                    End If
                End If
            End With
        End If
    End Sub
    ''' <summary>
    ''' Works like txbksp_TextChanged for the start values, using element 0 of the stored Tx and Rx.
    ''' </summary>
    Private Sub txbkst_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        If Not (txbkst.Text = "") AndAlso bkIndex >= 0 AndAlso XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex).ChildNodes.Count <> 0 Then
            Dim deltaTR As Double = 0, newTx As Double
            With XDoc.LastChild.ChildNodes(tbIndex).ChildNodes(bdIndex).ChildNodes(bkIndex)
                If Not (.Attributes("Tx") Is Nothing Or .Attributes("Rx") Is Nothing) Then
                    Dim storedTx As Double = Convert.ToDouble(.Attributes("Tx").Value.Split(","c)(0), CultureInfo.CreateSpecificCulture("en-US"))
                    Dim storedRx As Double = Convert.ToDouble(.Attributes("Rx").Value.Split(","c)(0), CultureInfo.CreateSpecificCulture("en-US"))
                    deltaTR = storedRx - storedTx
                    If deltaTR <> 0 Then
                        Try
                            newTx = Convert.ToDouble(txbkst.Text, CultureInfo.CreateSpecificCulture("en-US")) : If newTx + deltaTR < 0 Then Exit Sub
                        Catch ex As Exception
                            Exit Sub
                        End Try
                        rxbkst.Text = (newTx + deltaTR).ToString(CultureInfo.CreateSpecificCulture("en-US"))
                    End If
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Appends an empty BandList tab with the given name at the end, selects it and makes it the
    ''' tab to load.
    ''' </summary>
    Private Sub MenuItem_New_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim newName As String = InputBox("Please enter new tab name:", "Add new tab", "")
        If newName <> "" Then
            Dim att As XmlAttribute = XDoc.CreateAttribute("name")
            att.Value = newName
            Dim xnd As XmlNode = XDoc.CreateElement("BandList") : xnd.Attributes.Append(att)
            XDoc.LastChild.AppendChild(xnd) : lvTabs.ItemsSource = XDoc.LastChild.ChildNodes
            lvTabs.SelectedIndex = lvTabs.Items.Count - 1 : LoadTabIdx = lvTabs.SelectedIndex
        End If
    End Sub

    Private Sub MenuItem_Del_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If tbIndex >= 0 Then
            Dim tbnd As XmlNode = XDoc.LastChild.ChildNodes(tbIndex)
            Dim tbName = tbnd.Attributes("name").Value
            If MsgBox(String.Format("Do you want to delete Tab '{0}'?", tbName), MsgBoxStyle.YesNo, "Delete Tab") <> MsgBoxResult.No Then
                XDoc.LastChild.RemoveChild(tbnd)
                ' Keeps LoadTabIdx on the same tab. Removing an earlier tab shifts it down (3
                ' becomes 2 when tab 1 goes), removing the loaded tab falls back to 0, and
                ' removing a later tab leaves it alone.
                If tbIndex < LoadTabIdx Then
                    LoadTabIdx -= 1
                ElseIf tbIndex = LoadTabIdx Then
                    LoadTabIdx = 0
                End If
                ReflashTab()
            End If
        End If
    End Sub
    Private Sub MenuItem_Dup_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If tbIndex >= 0 Then
            Dim tbnd As XmlNode = XDoc.LastChild.ChildNodes(tbIndex)
            Dim tbName As String = tbnd.Attributes("name").Value
            tbName = InputBox("Please enter new tab name:", "Duplicate tab", tbName)
            If tbName <> "" Then
                ' Clone copies the tab with all its bands and blocks; only the name is changed.
                Dim newNd As XmlNode = tbnd.Clone : newNd.Attributes("name").Value = tbName
                ' The copy is placed directly after its source tab, so the index of a loaded tab
                ' after it grows by one.
                XDoc.LastChild.InsertAfter(newNd, tbnd)
                If tbIndex < LoadTabIdx Then LoadTabIdx += 1
                ReflashTab()
            End If
        End If
    End Sub
End Class
