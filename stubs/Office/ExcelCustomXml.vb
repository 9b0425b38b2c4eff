' Stands in for Excel's custom XML parts (Microsoft.Office.Core.CustomXMLParts), which are not
' here: XML documents kept in a workbook; the Excel stand-in saves and reopens them with the file.
Namespace Microsoft.Office.Core

    ''' <summary>A workbook's custom XML parts, or those of one namespace.</summary>
    Public Class CustomXMLParts
        Implements IEnumerable

        Private ReadOnly all As List(Of CustomXMLPart)
        Private ReadOnly uri As String

        Public Sub New()
            all = New List(Of CustomXMLPart)
        End Sub

        Private Sub New(all As List(Of CustomXMLPart), uri As String)
            Me.all = all : Me.uri = uri
        End Sub

        Private ReadOnly Property Items As List(Of CustomXMLPart)
            Get
                Return If(uri Is Nothing, all, all.Where(Function(p) p.NamespaceURI = uri).ToList())
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        ''' <summary>1-based.</summary>
        Default Public ReadOnly Property Item(Index As Object) As CustomXMLPart
            Get
                ' An index outside 1 to Count throws the list's ArgumentOutOfRangeException, not
                ' the COM error Office raises.
                Return Items(CInt(Index) - 1)
            End Get
        End Property

        Public Function SelectByNamespace(NamespaceURI As String) As CustomXMLParts
            Return New CustomXMLParts(all, NamespaceURI)
        End Function

        Public Function Add(Optional XML As String = "") As CustomXMLPart
            ' Any text is kept, even XML that does not parse. Office's Add rejects XML that is not
            ' well formed.
            Dim part As New CustomXMLPart(all, XML)
            all.Add(part)
            Return part
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function

        Friend Sub Load(texts As IEnumerable(Of String))
            For Each xmlText In texts
                Add(xmlText)
            Next
        End Sub

        Friend Function Texts() As List(Of String)
            Return all.Select(Function(p) p.XML).ToList()
        End Function
    End Class

    ''' <summary>One XML document in a workbook.</summary>
    Public Class CustomXMLPart
        Private ReadOnly owner As List(Of CustomXMLPart)

        Friend Sub New(owner As List(Of CustomXMLPart), xml As String)
            Me.owner = owner : Me.XML = xml
        End Sub

        Public ReadOnly Property XML As String

        ''' <summary>The namespace of the root element.</summary>
        Public ReadOnly Property NamespaceURI As String
            Get
                Try
                    Return Global.System.Xml.Linq.XDocument.Parse(XML).Root.Name.NamespaceName
                Catch ex As Global.System.Xml.XmlException
                    Return ""
                End Try
            End Get
        End Property

        Public Sub Delete()
            owner.Remove(Me)
        End Sub
    End Class

End Namespace
