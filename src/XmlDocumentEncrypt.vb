' Reads and writes an XmlDocument as plain text lines. Save writes the outer XML of each child of
' the last node, one after another, and Load wraps the file's text in a new root element before
' parsing. Encrypt and Decrypt return text unchanged, so the file holds the children's XML as
' written. Only the children survive a round trip; the original root's name and attributes become
' root.
Imports System.IO
Imports System.Security
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Security.Cryptography

Class XmlDocumentEncrypt
    Inherits XmlDocument

    Private Function Encrypt(c As String) As String
        Return c
    End Function

    ''' <summary>
    ''' Children with empty outer XML are skipped; each child is written with a line break and
    ''' copied to the file in child order. FileMode.Create replaces an existing file.
    ''' </summary>
    Public Function Save(fileName As String) As Boolean
        Dim root As XmlNode = Me.LastChild

        Dim strms As List(Of MemoryStream) = New List(Of MemoryStream)
        For Each nde As XmlNode In root.ChildNodes
            Dim str As String = nde.OuterXml

            If (str <> "") Then
                Dim strm = New MemoryStream()
                Dim sw As StreamWriter = New StreamWriter(strm)
                Dim c As String = Encrypt(str)
                strm.Capacity = c.Length
                sw.WriteLine(c)
                sw.Flush()
                strm.Flush()
                strms.Add(strm)
            End If
        Next

        Dim fs As FileStream = New FileStream(fileName, FileMode.Create)
        For Each strm In strms
            strm.WriteTo(fs)
        Next

        fs.Flush()

        fs.Close()
        Return True
    End Function

    ''' <summary>
    ''' Lines keep their order and regain line breaks through WriteLine. XmlResolver is cleared so
    ''' LoadXml resolves no external resources.
    ''' </summary>
    Public Function Load(fileName As String) As Boolean
        Dim strms As List(Of StreamReader) = New List(Of StreamReader)
        Dim fs As StreamReader = New StreamReader(fileName)

        While True
            Dim line = fs.ReadLine
            If line Is Nothing Then
                Exit While
            End If
            Dim ms As MemoryStream = New MemoryStream()
            Dim sw As StreamWriter = New StreamWriter(ms)
            sw.WriteLine(line)
            sw.Flush()
            ms.Flush()
            ms.Position = 0
            strms.Add(New StreamReader(ms))
        End While

        Dim text As String = ""
        For Each s In strms
            text &= s.ReadToEnd
        Next
        fs.Close()
        strms.Clear()

        Me.XmlResolver = Nothing
        Me.LoadXml(String.Format("<root>{0}</root>", Decrypt(text)))

        Return True

    End Function

    Private Function Decrypt(c As String) As String
        Return c
    End Function
End Class
