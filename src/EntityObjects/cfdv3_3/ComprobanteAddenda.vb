' Wraps a list of arbitrary XML elements in an element of the namespace set by XmlTypeAttribute,
' and converts it to and from XML text and files. Serialize(encoding) and Deserialize(xml) do the
' actual work through one shared XmlSerializer, and every SaveToFile and LoadFromFile overload
' ends in them. Overloads that take a ByRef exception catch every Exception, return False and hand
' back the caught exception. The other overloads let exceptions propagate. UTF-8 is used when no
' encoding is given.
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO

Namespace EntityObjects.cfdv3_3
    ''' <summary>
    ''' Utilizado para referirse a las definiciones o información extendida del elemento.
    ''' </summary>
    <System.SerializableAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1087.0"), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/cfd/3")> _
    Public Class ComprobanteAddenda

        ''' <summary>
        ''' Starts as an empty list, so Any is not Nothing on a new instance. XmlSerializer fills it
        ''' with every child element that no other member maps.
        ''' </summary>
        Private anyField As System.Collections.Generic.List(Of System.Xml.XmlElement)

        Public Sub New()
            MyClass.anyField = New System.Collections.Generic.List(Of System.Xml.XmlElement)()
        End Sub

        ''' <summary>
        ''' Cualquier elemento XML arbitrario que conforme a las reglas de constitución de la XML Schema Definition language
        ''' </summary>
        <System.Xml.Serialization.XmlAnyElementAttribute(Order:=0)> _
        Public Property Any() As System.Collections.Generic.List(Of System.Xml.XmlElement)
            Get
                Return Me.anyField
            End Get
            Set(ByVal value As System.Collections.Generic.List(Of System.Xml.XmlElement))
                Me.anyField = value
            End Set
        End Property

        Private Shared sSerializer As XmlSerializer

        ''' <summary>
        ''' Built on first use and reused by every later call from any instance.
        ''' </summary>
        Private Shared ReadOnly Property Serializer() As XmlSerializer
            Get
                If sSerializer Is Nothing Then
                    sSerializer = New XmlSerializer(GetType(ComprobanteAddenda))
                End If
                Return sSerializer
            End Get
        End Property

        ''' <summary>
        ''' Writes this object through an XmlWriter into memory, then reads the bytes back as a
        ''' string with the same encoding, so the XML declaration names that encoding.
        ''' </summary>
        Public Overridable Function Serialize(encoding As System.Text.Encoding) As String
            Dim reader As System.IO.StreamReader = Nothing
            Dim ms As MemoryStream = Nothing
            Try
                ms = New MemoryStream()
                Dim settings As New XmlWriterSettings()
                settings.Encoding = encoding

                Dim w As XmlWriter = XmlWriter.Create(ms, settings)
                Serializer.Serialize(w, Me)
                ' Rewinds the stream: writing leaves the position at the end, and reading from
                ' there would return an empty string.
                ms.Seek(0, SeekOrigin.Begin)

                ' The StreamReader recognizes a byte order mark written by the encoding and skips
                ' it, so the returned string starts at the XML declaration.
                reader = New StreamReader(ms, encoding)
                Serialize = reader.ReadToEnd()
            Finally
                If reader IsNot Nothing Then
                    reader.Dispose()
                End If
                If ms IsNot Nothing Then
                    ms.Dispose()
                End If
            End Try
            Return Serialize
        End Function

        Public Overridable Function Serialize() As String
            Return Serialize(Encoding.UTF8)
        End Function

        ''' <summary>
        ''' Non-throwing form. obj and exception are cleared first, so on failure obj is Nothing and
        ''' exception holds the cause, and the Boolean tells which case occurred.
        ''' </summary>
        Public Shared Function Deserialize(xml As String, ByRef obj As ComprobanteAddenda, ByRef [exception] As Exception) As Boolean
            [exception] = Nothing
            obj = Nothing
            Try
                obj = Deserialize(xml)
                Deserialize = True
            Catch ex As Exception
                [exception] = ex
                Deserialize = False
            End Try
            Return Deserialize
        End Function

        ''' <summary>
        ''' Works like the overload above, but the caught exception is dropped and only the Boolean
        ''' reports failure.
        ''' </summary>
        Public Shared Function Deserialize(xml As String, ByRef obj As ComprobanteAddenda) As Boolean
            Dim [exception] As Exception = Nothing
            Return Deserialize(xml, obj, [exception])
        End Function

        ''' <summary>
        ''' Throws on malformed XML or on a root element that does not match this type. A Nothing
        ''' string fails as soon as the StringReader is created.
        ''' </summary>
        Public Shared Function Deserialize(xml As String) As ComprobanteAddenda
            Dim reader As StringReader = Nothing
            Try
                reader = New StringReader(xml)
                Return CType(Serializer.Deserialize(XmlReader.Create(reader)), ComprobanteAddenda)
            Finally
                If reader IsNot Nothing Then
                    reader.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Returns False with the caught exception instead of throwing.
        ''' </summary>
        Public Overridable Function SaveToFile(fileName As String, encoding As Encoding, ByRef [exception] As Exception) As Boolean
            [exception] = Nothing
            Try
                SaveToFile(fileName, encoding)
                SaveToFile = True
            Catch ex As Exception
                [exception] = ex
                SaveToFile = False
            End Try
            Return SaveToFile
        End Function

        Public Overridable Function SaveToFile(fileName As String, ByRef [exception] As Exception) As Boolean
            Return SaveToFile(fileName, Encoding.UTF8, [exception])
        End Function

        Public Overridable Sub SaveToFile(fileName As String)
            SaveToFile(fileName, Encoding.UTF8)
        End Sub

        ''' <summary>
        ''' Overwrites fileName (append is False) and writes with the same encoding the XML was
        ''' serialized in, so the bytes match the declaration. WriteLine adds a line break after the
        ''' document.
        ''' </summary>
        Public Overridable Sub SaveToFile(fileName As String, encoding As Encoding)
            Dim writer As StreamWriter = Nothing
            Try
                Dim xmlString As String = Serialize(encoding)
                writer = New StreamWriter(fileName, False, encoding)
                writer.WriteLine(xmlString)
                ' Close flushes the text to disk. The Dispose in Finally also covers the path
                ' where serialization or writing threw.
                writer.Close()
            Finally
                If writer IsNot Nothing Then
                    writer.Dispose()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Non-throwing form: on failure obj is Nothing, exception holds the cause and the result
        ''' is False.
        ''' </summary>
        Public Shared Function LoadFromFile(fileName As String, encoding As Encoding, ByRef obj As ComprobanteAddenda, ByRef [exception] As Exception) As Boolean
            [exception] = Nothing
            obj = Nothing
            Try
                obj = LoadFromFile(fileName, encoding)
                LoadFromFile = True
            Catch ex As Exception
                [exception] = ex
                LoadFromFile = False
            End Try
            Return LoadFromFile
        End Function

        Public Shared Function LoadFromFile(fileName As String, ByRef obj As ComprobanteAddenda, ByRef [exception] As Exception) As Boolean
            Return LoadFromFile(fileName, Encoding.UTF8, obj, [exception])
        End Function

        Public Shared Function LoadFromFile(fileName As String, ByRef obj As ComprobanteAddenda) As Boolean
            Dim [exception] As Exception = Nothing
            Return LoadFromFile(fileName, obj, [exception])
        End Function

        Public Shared Function LoadFromFile(fileName As String) As ComprobanteAddenda
            Return LoadFromFile(fileName, Encoding.UTF8)
        End Function

        ''' <summary>
        ''' Opens the file read-only, and FileMode.Open makes a missing file throw instead of
        ''' creating one. The file is closed before parsing, so it is not held open while
        ''' Deserialize runs, and the Finally matters only when reading fails.
        ''' </summary>
        Public Shared Function LoadFromFile(fileName As String, encoding As Encoding) As ComprobanteAddenda
            Dim file As FileStream = Nothing
            Dim sr As StreamReader = Nothing
            Try
                file = New FileStream(fileName, FileMode.Open, FileAccess.Read)
                sr = New StreamReader(file, encoding)
                Dim xmlString As String = sr.ReadToEnd()
                sr.Close()
                file.Close()
                Return Deserialize(xmlString)
            Finally
                If file IsNot Nothing Then
                    file.Dispose()
                End If
                If sr IsNot Nothing Then
                    sr.Dispose()
                End If
            End Try
        End Function
    End Class

End Namespace
