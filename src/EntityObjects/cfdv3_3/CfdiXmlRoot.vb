Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Namespace EntityObjects
    ''' <summary>
    ''' Reads a SAT XML document (CFD/CFDI, retenciones) into T. Throws when the text is not T.
    ''' </summary>
    Public MustInherit Class CfdiXmlRoot(Of T)

        Public Shared Function Deserialize(xml As String) As T
            Using reader As New StringReader(xml)
                Return CType(New XmlSerializer(GetType(T)).Deserialize(XmlReader.Create(reader)), T)
            End Using
        End Function

        ''' <summary>
        ''' Reads the file as UTF-8 (a byte order mark wins).
        ''' </summary>
        Public Shared Function LoadFromFile(fileName As String) As T
            Return Deserialize(File.ReadAllText(fileName, Encoding.UTF8))
        End Function
    End Class
End Namespace
