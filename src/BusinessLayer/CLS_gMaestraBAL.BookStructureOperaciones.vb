Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace BusinessLayer
    Partial Public Class CLS_gMaestraBAL

        ''' <summary>
        ''' The operations book (m_BookNameOperacion) with the gMaestra fields.
        ''' </summary>
        Public Function GetBookStructureOperaciones(ByVal AssemblyName As String) As CLS_BookStructure
            ' Stays Nothing only until the constructor succeeds. Any failure inside Try is
            ' rethrown, so callers never get Nothing back from this method.
            Dim voItm As CLS_BookStructure = Nothing

            Try
                Dim voNewBookInfo As New CLS_BookInfo()
                voNewBookInfo.Description = "Tabla maestra de operaciones"
                voNewBookInfo.IsForModule = True
                voNewBookInfo.Name = CLS_gMaestraBAL.m_BookNameOperacion

                Dim voTemplate As New CLS_Template()
                voTemplate.Description = CLS_gMaestraBAL.m_BookNameOperacion
                ' The field list from GetTemplateFieldCollection is used unchanged. The branch
                ' book below starts from its own collection instead.
                voTemplate.Fields = Me.GetTemplateFieldCollection()
                ' Both books take the shared m_Version, so changing that value changes the version
                ' of each template built here.
                voTemplate.Version = CLS_gMaestraBAL.m_Version

                ' The title passed here repeats the book Description, so both strings must be
                ' edited together to stay consistent.
                voItm = New CLS_BookStructure(AssemblyName, voNewBookInfo, "Tabla maestra de operaciones", voTemplate)

            Catch ex As Exception
                ' The method name is prefixed to the message and the original exception is kept as
                ' InnerException, so the details of the real failure survive.
                Throw New Exception(String.Format("GetBookStructureOperaciones: {0}", ex.Message), ex)
            End Try

            Return voItm
        End Function

        ''' <summary>
        ''' The branch book (aud_sucursales): ImportFilePathCancel, and ImportFilePath, the folder of
        ''' TXT layouts that option GAV imports for a branch.
        ''' </summary>
        Public Function GetBookStructureAud_suc(ByVal AssemblyName As String) As CLS_BookStructure
            Dim voItm As CLS_BookStructure = Nothing

            Try
                Dim voNewBookInfo As New CLS_BookInfo()
                voNewBookInfo.Description = "Sucursales"
                voNewBookInfo.IsForModule = True
                voNewBookInfo.Name = "aud_sucursales"

                Dim voTemplate As New CLS_Template()
                voTemplate.Description = "aud_sucursales"
                ' Fields must be a non-null collection because ImportFilePath is added to it
                ' below. A Nothing here would surface as the wrapped exception from the Catch.
                voTemplate.Fields = Me.GetTemplateFieldCollectionAud_Suc()
                voTemplate.Version = CLS_gMaestraBAL.m_Version

                Dim voTemplateFld As New CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "ImportFilePath"
                    .FieldName = "ImportFilePath"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 300
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 1
                    .Width = 112
                End With
                ' Added after the base fields, so ImportFilePath is the last entry in Fields.
                voTemplate.Fields.Add(voTemplateFld)

                voItm = New CLS_BookStructure(AssemblyName, voNewBookInfo, "Sucursales", voTemplate)

            Catch ex As Exception
                ' Same wrapping as the operations book, tagged with this method's name.
                Throw New Exception(String.Format("GetBookStructureAud_suc: {0}", ex.Message), ex)
            End Try

            Return voItm
        End Function

    End Class
End Namespace
