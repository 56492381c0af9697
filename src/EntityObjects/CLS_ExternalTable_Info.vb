Imports System.IO
Imports System.Xml.Serialization

Namespace EntityObjects
    ''' <summary>
    ''' Settings of the outside SQL sources, kept as XML in one file: the servers and, for each
    ''' server (ConfigId + ConfigKey), the mapping of Guardata fields to the table's columns.
    ''' </summary>
    Public Class CLS_ExternalTable_Info
        Public Property ServerConfig As List(Of CLS_ExternalTable_InfoServerConfig)
        Public Property BindingFields As List(Of CLS_ExternalTable_InfoBindingFields)

        ''' <summary>
        ''' Reads the settings from FileName; when the file does not exist, writes this instance
        ''' there and returns it.
        ''' </summary>
        Public Function LoadOrSaveFromFile(ByVal FileName As String) As CLS_ExternalTable_Info
            Dim Serializer As New XmlSerializer(GetType(CLS_ExternalTable_Info))
            If File.Exists(FileName) Then
                Using Reader As New StreamReader(FileName)
                    Return CType(Serializer.Deserialize(Reader), CLS_ExternalTable_Info)
                End Using
            End If
            Using Writer As New StreamWriter(FileName)
                Serializer.Serialize(Writer, Me)
            End Using
            Return Me
        End Function
    End Class

    ''' <summary>
    ''' One outside server and table. CustomField1 "VARIADO" means the table has its own Origen
    ''' column.
    ''' </summary>
    Public Class CLS_ExternalTable_InfoServerConfig
        Public Property Id As Integer
        Public Property Key As String
        Public Property Server As String
        Public Property UserName As String
        Public Property Password As String
        Public Property DataBaseName As String
        Public Property TableName As String
        Public Property CustomField1 As String
    End Class

    Public Class CLS_ExternalTable_InfoBindingFields
        Public Property ConfigId As Integer
        Public Property ConfigKey As String
        Public Property Field As List(Of CLS_ExternalTable_InfoBindingFieldsField)
    End Class

    ''' <summary>
    ''' FieldName is the Guardata name; BindingFieldName the outside column (blank: not mapped).
    ''' </summary>
    Public Class CLS_ExternalTable_InfoBindingFieldsField
        Public Property FieldName As String
        Public Property BindingFieldName As String
    End Class
End Namespace
