Imports System.Collections.Generic

Namespace Global.dorrador.Sys.Xml

    ''' <summary>Reason of the last failed loadXML/load (empty when the document loaded).</summary>
    Public Class XmlParseError
        ''' <summary>
        ''' Set by loadXML and load: "" and errorCode 0 after a successful load, the exception
        ''' message and -1 after a failed one.
        ''' </summary>
        Public Property reason As String = ""
        Public Property errorCode As Integer
    End Class

    ''' <summary>An XML node with the members the code uses (text, nodeName, child and XPath access).</summary>
    Public Class XmlNode
        ''' <summary>
        ''' The wrapped .NET node; each member works on it directly, so two wrappers of the same
        ''' node see each other's changes.
        ''' </summary>
        Protected moNode As Global.System.Xml.XmlNode

        Public Sub New(ByVal oNode As Global.System.Xml.XmlNode)
            moNode = oNode
        End Sub

        ''' <summary>
        ''' A null .NET result stays Nothing, so callers can test a selectSingleNode or lastChild
        ''' result against Nothing as with MSXML.
        ''' </summary>
        Friend Shared Function goWrap(ByVal oNode As Global.System.Xml.XmlNode) As XmlNode
            If oNode Is Nothing Then Return Nothing
            Return New XmlNode(oNode)
        End Function

        Public ReadOnly Property oInnerNode As Global.System.Xml.XmlNode
            Get
                Return moNode
            End Get
        End Property

        Public Property text As String
            Get
                ' Reads the text of all descendants joined together; setting it replaces every
                ' child with a single text node.
                Return moNode.InnerText
            End Get
            Set(ByVal value As String)
                moNode.InnerText = value
            End Set
        End Property

        Public ReadOnly Property nodeName As String
            Get
                Return moNode.Name
            End Get
        End Property

        Public ReadOnly Property xml As String
            Get
                Return moNode.OuterXml
            End Get
        End Property

        Public ReadOnly Property childNodes As List(Of XmlNode)
            Get
                Dim colNodes As New List(Of XmlNode)
                ' Builds a new list of new wrappers on each read, so removing children during a
                ' For Each over the result does not disturb the loop.
                For Each oChild As Global.System.Xml.XmlNode In moNode.ChildNodes
                    colNodes.Add(New XmlNode(oChild))
                Next
                Return colNodes
            End Get
        End Property

        Public ReadOnly Property lastChild As XmlNode
            Get
                Return goWrap(moNode.LastChild)
            End Get
        End Property

        Public Function selectSingleNode(ByVal sXPath As String) As XmlNode
            Return goWrap(moNode.SelectSingleNode(sXPath))
        End Function

        Public Function selectNodes(ByVal sXPath As String) As List(Of XmlNode)
            Dim colNodes As New List(Of XmlNode)
            ' The matches are copied into a list at once, so later changes to the tree do not
            ' change a list already returned.
            For Each oChild As Global.System.Xml.XmlNode In moNode.SelectNodes(sXPath)
                colNodes.Add(New XmlNode(oChild))
            Next
            Return colNodes
        End Function

        Public Function appendChild(ByVal oChild As XmlNode) As XmlNode
            ' The child must belong to the same .NET document (made by createElement or
            ' ImportNode), otherwise AppendChild raises an ArgumentException.
            Return goWrap(moNode.AppendChild(oChild.oInnerNode))
        End Function

        Public Function removeChild(ByVal oChild As XmlNode) As XmlNode
            Return goWrap(moNode.RemoveChild(oChild.oInnerNode))
        End Function
    End Class

    ''' <summary>An XML document with the MSXML-style members the code uses; loadXML reports failure instead of throwing.</summary>
    Public Class XmlDocument
        Private moDoc As New Global.System.Xml.XmlDocument

        Public ReadOnly Property parseError As New XmlParseError

        Public ReadOnly Property oInnerDocument As Global.System.Xml.XmlDocument
            Get
                Return moDoc
            End Get
        End Property

        ''' <summary>
        ''' Only XML syntax errors are caught and reported through parseError; a successful load
        ''' replaces the previous content and clears the previous reason.
        ''' </summary>
        Public Function loadXML(ByVal sXml As String) As Boolean
            Try
                moDoc.LoadXml(sXml)
                parseError.reason = ""
                parseError.errorCode = 0
                Return True
            Catch ex As Global.System.Xml.XmlException
                parseError.reason = ex.Message
                parseError.errorCode = -1
                Return False
            End Try
        End Function

        Public Function load(ByVal sPath As String) As Boolean
            Try
                ' Every exception is caught here, so a missing or unreadable file also returns
                ' False with its message in parseError.
                moDoc.Load(sPath)
                parseError.reason = ""
                parseError.errorCode = 0
                Return True
            Catch ex As Exception
                parseError.reason = ex.Message
                parseError.errorCode = -1
                Return False
            End Try
        End Function

        Public ReadOnly Property xml As String
            Get
                Return moDoc.OuterXml
            End Get
        End Property

        Public ReadOnly Property documentElement As XmlNode
            Get
                ' Nothing until a document with a root element has been loaded or appended.
                Return XmlNode.goWrap(moDoc.DocumentElement)
            End Get
        End Property

        Public Function selectSingleNode(ByVal sXPath As String) As XmlNode
            Return XmlNode.goWrap(moDoc.SelectSingleNode(sXPath))
        End Function

        Public Function selectNodes(ByVal sXPath As String) As List(Of XmlNode)
            ' Wraps the document itself as a node so the XPath runs from the document root and
            ' reuses XmlNode's list building.
            Return New XmlNode(moDoc).selectNodes(sXPath)
        End Function

        Public Function createElement(ByVal sName As String) As XmlNode
            ' The element belongs to this document but is not in the tree until it is appended or
            ' inserted.
            Return New XmlNode(moDoc.CreateElement(sName))
        End Function

        Public Function appendChild(ByVal oChild As XmlNode) As XmlNode
            ' A document holds one root element; appending a second one raises an
            ' InvalidOperationException.
            Return XmlNode.goWrap(moDoc.AppendChild(oChild.oInnerNode))
        End Function

        ''' <summary>Writes the document indented to a file.</summary>
        Public Function saveFormated(ByVal sPath As String) As Boolean
            Dim oSettings As New Global.System.Xml.XmlWriterSettings
            oSettings.Indent = True
            ' The path is passed through FileSystem.gsLocalPath before the file is created; the
            ' Using block disposes the writer so its output is flushed and the file closed.
            Using oWriter As Global.System.Xml.XmlWriter = Global.System.Xml.XmlWriter.Create(Sys.FileObjects.FileSystem.gsLocalPath(sPath), oSettings)
                oInnerDocument.Save(oWriter)
            End Using
            ' Write errors are raised rather than returned, so True only means the save finished.
            Return True
        End Function

        ''' <summary>The document's top-level nodes: declaration, document type, root element.</summary>
        Public ReadOnly Property childNodes As List(Of XmlNode)
            Get
                Return New XmlNode(moDoc).childNodes
            End Get
        End Property

        ''' <summary>A DOCTYPE node; its external DTD is named, never fetched.</summary>
        Public Function createDocumentType(ByVal sName As String, ByVal sPublicID As String, ByVal sSystemID As String, ByVal sInternalSubset As String) As XmlNode
            ' With no resolver, the system ID of the DTD is only recorded; the setting stays on
            ' the document and also applies to later loads.
            moDoc.XmlResolver = Nothing
            Return New XmlNode(moDoc.CreateDocumentType(sName, sPublicID, sSystemID, sInternalSubset))
        End Function

        Public Function InsertAfter(ByVal oNewChild As XmlNode, ByVal oRefChild As XmlNode) As XmlNode
            ' Inserts a top-level node, e.g. a DOCTYPE, right after oRefChild, which must already
            ' be a child of the document.
            Return XmlNode.goWrap(moDoc.InsertAfter(oNewChild.oInnerNode, oRefChild.oInnerNode))
        End Function

        ''' <summary>A copy of a node of another document, owned by this one.</summary>
        Public Function ImportNode(ByVal oNode As XmlNode, ByVal bDeep As Boolean) As XmlNode
            ' With bDeep True the whole subtree is copied; the copy belongs to this document but
            ' is not attached until appended or inserted.
            Return XmlNode.goWrap(moDoc.ImportNode(oNode.oInnerNode, bDeep))
        End Function

        ''' <summary>The whole document as text, declaration and document type included.</summary>
        Public ReadOnly Property innerXml_Original As String
            Get
                ' Unindented text of all top-level nodes, unlike the file that saveFormated
                ' writes.
                Return moDoc.InnerXml
            End Get
        End Property
    End Class

End Namespace
