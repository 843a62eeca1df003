Imports System.Runtime.CompilerServices
Imports System.Xml

Namespace FlarenetFramework

    ''' <summary>
    ''' Moves between a live XElement and an XmlNode copy of it: the wizards read definitions as
    ''' XmlNodes and write back through the XElement the node came from.
    ''' </summary>
    Public Module XmlNodeExtension

        ''' <summary>Each copied XmlElement → the live element it was made from.</summary>
        Private ReadOnly m_Sources As New ConditionalWeakTable(Of XmlNode, XElement)

        ''' <summary>An XmlElement copy of the element and its subtree, each copied node remembering its source.</summary>
        <Extension>
        Public Function GetXMLNode(element As XElement) As XmlNode
            If element Is Nothing Then Return Nothing
            Dim doc As New XmlDocument()
            Using reader = element.CreateReader()
                doc.Load(reader)
            End Using
            Register(doc.DocumentElement, element)
            Return doc.DocumentElement
        End Function

        ''' <summary>The live element an XmlNode from GetXMLNode was copied from (with its Parent).</summary>
        <Extension>
        Public Function GetXElement(node As XmlNode) As XElement
            Dim element As XElement = Nothing
            If node IsNot Nothing AndAlso m_Sources.TryGetValue(node, element) Then Return element
            Return Nothing
        End Function

        Private Sub Register(node As XmlNode, element As XElement)
            m_Sources.Remove(node)
            m_Sources.Add(node, element)
            Dim children = node.ChildNodes.OfType(Of XmlElement)().ToList()
            Dim sources = element.Elements().ToList()
            For i = 0 To Math.Min(children.Count, sources.Count) - 1
                Register(children(i), sources(i))
            Next
        End Sub

    End Module

End Namespace
