' Stand-in for the outside helper library HelpersObnorelPublic, which can't be had:
' only the members the handler calls, doing the real work with the framework's XML classes.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Namespace HelpersObnorelPublic

    Public Module Data
        Public Function GenericToXML(ByVal obj As Object, ByVal rootName As String) As XmlDocument
            Dim serializer As New XmlSerializer(obj.GetType(), New XmlRootAttribute(rootName))
            Dim noNamespaces As New XmlSerializerNamespaces()
            noNamespaces.Add("", "")
            Dim sw As New StringWriter()
            serializer.Serialize(sw, obj, noNamespaces)
            Dim doc As New XmlDocument()
            doc.LoadXml(sw.ToString())
            Return doc
        End Function
    End Module

    Namespace XML
        Public Module Converts
            Public Function XmlDocToBytes(ByVal doc As XmlDocument) As Byte()
                Return System.Text.Encoding.UTF8.GetBytes(doc.OuterXml)
            End Function
        End Module
    End Namespace

End Namespace
