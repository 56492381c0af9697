Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer

Namespace BusinessLayer
    ''' <summary>
    ''' The related UUIDs of the CFDI (UUIDRelacionadoCFDI); its data access is CLS_UUIDRelacionadoCFDI_DAL.
    ''' </summary>
    Public Class CLS_UUIDRelacionadoCFDI_BAL
        Public Const m_Version As String = "1.0.0.0"

        Public Sub New(ConnectionString As String)
        End Sub

        Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            Return New CLS_Template_Field_Collection
        End Function

        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Dim result As CLS_BookStructure = Nothing

            Try
                Dim BookInfo As New CLS_BookInfo

                BookInfo.Description = "UUID relacionados de los CFDI"
                BookInfo.IsForModule = True
                BookInfo.Name = CLS_UUIDRelacionadoCFDI_DAL.m_BookName

                Dim template As New CLS_Template
                template.Description = CLS_UUIDRelacionadoCFDI_DAL.m_BookName
                template.Fields = Me.GetTemplateFieldCollection
                template.Version = m_Version
                result = New CLS_BookStructure(AssemblyName, BookInfo, "UUID relacionados de los CFDI", template)

            Catch ex As Exception
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
            Return result
        End Function

    End Class
End Namespace
