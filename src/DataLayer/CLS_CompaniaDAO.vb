' Reads and writes one company-information record kept in a "book" whose physical table name is
' looked up at run time from the prefix constant. Reads go through GetCompaniaInfoAsTable, which
' asks CLS_MAESTRA for the header table name and selects rows with num_doc above zero.
' GetCompaniaInfo then maps the first returned row onto a CLS_CompaniaInfo and its fiscal address.
' Insert and Update build the same ordered list of thirteen CHAR field/value pairs and hand it to
' the book functions, with Update keyed by the entity's Id. The queries use the inherited
' ConnectionString.
Option Explicit On
Option Strict On
Imports Sat = LORVAVEX.MINETRA
Imports Cosoft = LORVAVEX.MINETRA
Imports MinetraBook = LORVAVEX.MINETRA.CoreFoundation.eBOOK

Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace DataLayer
    Public Class CLS_CompaniaDAO
        Inherits Cosoft.CoreFoundation.Common.DataLayer.CLS_BaseDataObject

        ''' <summary>
        ''' Shared by every method: it is the key for resolving the table name on reads and the book
        ''' identifier for InsertinBook and UpdateinBook, so changing it moves reads and writes
        ''' together.
        ''' </summary>
        Public Const m_BookNamePrefix As String = "eFact_CompanyInfo"

        ''' <summary>
        ''' Returns Nothing when the table is Nothing or has no rows; otherwise only the first row
        ''' is used. The query has no ORDER BY, so with several rows the database decides which one
        ''' comes first.
        ''' </summary>
        Public Function GetCompaniaInfo() As CLS_CompaniaInfo
            Dim compInfoDt As DataTable
            Dim drCI As DataRow

            Dim compRet As CLS_CompaniaInfo = Nothing
            Try
                compInfoDt = GetCompaniaInfoAsTable()
                If Not compInfoDt Is Nothing AndAlso compInfoDt.Rows.Count > 0 Then
                    drCI = compInfoDt.Rows(0)
                    compRet = New CLS_CompaniaInfo

                    ' CInt throws on a DBNull or non-numeric num_doc, and the Catch below reports
                    ' that. The other columns use ToString, so a DBNull there becomes an empty
                    ' string instead of failing. Example: num_doc 7 gives Id 7.
                    compRet.Id = CInt(drCI("num_doc"))
                    compRet.Rfc = drCI("rfc").ToString
                    compRet.RazonSocial = drCI("razonSocial").ToString

                    ' Assigns straight into DomicilioFical, so this relies on the new
                    ' CLS_CompaniaInfo already holding an address object; if it did not, this line
                    ' would raise a NullReferenceException.
                    compRet.DomicilioFical.Calle = drCI("calle").ToString
                    ' The read uses "noExterior" while Insert and Update write "NoExterior".
                    ' DataRow column lookup ignores case unless the table is set to be case
                    ' sensitive.
                    compRet.DomicilioFical.noExterior = drCI("noExterior").ToString
                    compRet.DomicilioFical.noInterior = drCI("noInterior").ToString
                    compRet.DomicilioFical.Colonia = drCI("colonia").ToString
                    compRet.DomicilioFical.Localidad = drCI("localidad").ToString
                    compRet.DomicilioFical.Municipio = drCI("municipio").ToString
                    compRet.DomicilioFical.Estado = drCI("estado").ToString
                    compRet.DomicilioFical.Pais = drCI("pais").ToString
                    compRet.DomicilioFical.CodigoPostal = drCI("codigoPostal").ToString
                    compRet.DomicilioFical.Referencia = drCI("referencia").ToString

                    compRet.Telefono = drCI("telefono").ToString
                End If
                Return compRet
            Catch ex As Exception
                ' Any failure is rethrown as a plain Exception whose message is prefixed with the
                ' class and method name. Only the message text carries over, because the original
                ' exception is not attached as the inner exception.
                Throw New Exception(String.Format("CLS_CompaniaDAO.GetCompaniaInfo: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Resolves the table name on every call with a fresh CLS_MAESTRA that shares this object's
        ''' connection string. The result may be an empty table, which GetCompaniaInfo treats as "no
        ''' company".
        ''' </summary>
        Public Function GetCompaniaInfoAsTable() As DataTable
            Try
                Dim tableName As String
                Dim header As MinetraBook.DataLayer.CLS_MAESTRA = New MinetraBook.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}
                tableName = header.GetHeaderTableName(m_BookNamePrefix)
                ' The num_doc>0 filter skips rows numbered zero or below, matching the filter in
                ' GetDocumentNumber so both methods see the same set of rows.
                Dim sqlStr As String = String.Format("select * from {0} where (num_doc>0);", tableName)

                Dim dt As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sqlStr, ConnectionString)


                Return dt
            Catch ex As Exception
                ' Rethrows the caught exception object, so GetCompaniaInfo wraps that same
                ' object's message.
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Yields a positive num_doc or 0. If the scalar is Nothing, DBNull, non-numeric or not
        ''' above zero, no Return runs and the function returns Integer's default of 0. Example: a
        ''' scalar of 5 returns 5, while no matching row yields Nothing and returns 0.
        ''' </summary>
        Public Function GetDocumentNumber() As Integer
            Dim tableName As String
            Dim header As MinetraBook.DataLayer.CLS_MAESTRA = New MinetraBook.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}
            tableName = header.GetHeaderTableName(m_BookNamePrefix)
            Dim sqlStr As String = String.Format("select top 1 num_doc from {0} where num_Doc > 0;", tableName)

            Dim oNumDoc = PROCNASA.DataAccess.SqlHelper.ExecuteScalar(sqlStr, ConnectionString)
            If Not oNumDoc Is Nothing AndAlso IsNumeric(oNumDoc) Then
                If CInt(oNumDoc) > 0 Then
                    Return CInt(oNumDoc)
                End If
            End If

        End Function

        ''' <summary>
        ''' Sends every field except num_doc; the number comes back from InsertinBook. The field
        ''' names and their order must stay in step with Update and with the columns GetCompaniaInfo
        ''' reads. A Nothing argument fails inside the With block.
        ''' </summary>
        Public Function Insert(CompaniaInfo As CLS_CompaniaInfo) As Integer
            Try

                Dim _Data As New List(Of Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues)
                With CompaniaInfo
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("rfc", .Rfc, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("razonSocial", .RazonSocial, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("calle", .DomicilioFical.Calle, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("NoExterior", .DomicilioFical.noExterior, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("NoInterior", .DomicilioFical.noInterior, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("colonia", .DomicilioFical.Colonia, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("localidad", .DomicilioFical.Localidad, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("municipio", .DomicilioFical.Municipio, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("estado", .DomicilioFical.Estado, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("pais", .DomicilioFical.Pais, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("codigoPostal", .DomicilioFical.CodigoPostal, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("referencia", .DomicilioFical.Referencia, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("telefono", .Telefono, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))

                End With

                ' Calls the book insert with the same prefix used for reads and returns its result
                ' unchanged as the new record's id.
                Dim newId As Integer = Sat.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(m_BookNamePrefix, _Data, Nothing)
                Return newId

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Builds the same thirteen pairs as Insert. The target row is chosen by CompaniaInfo.Id,
        ''' which GetCompaniaInfo fills from num_doc, so reading and then updating the same object
        ''' aims at the row that was read.
        ''' </summary>
        Public Function Update(CompaniaInfo As CLS_CompaniaInfo) As Integer
            Try
                Dim _Data As New List(Of Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues)
                With CompaniaInfo
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("rfc", .Rfc, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("razonSocial", .RazonSocial, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("calle", .DomicilioFical.Calle, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("NoExterior", .DomicilioFical.noExterior, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("NoInterior", .DomicilioFical.noInterior, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("colonia", .DomicilioFical.Colonia, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("localidad", .DomicilioFical.Localidad, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("municipio", .DomicilioFical.Municipio, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("estado", .DomicilioFical.Estado, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("pais", .DomicilioFical.Pais, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("codigoPostal", .DomicilioFical.CodigoPostal, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("referencia", .DomicilioFical.Referencia, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))
                    _Data.Add(New Cosoft.CoreFoundation.Common.DataLayer.CLS_FieldValues("telefono", .Telefono, Sat.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.CHAR))

                End With

                ' Passes UpdateinBook's integer result straight back to the caller without
                ' checking it.
                Return Sat.CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(m_BookNamePrefix, _Data, Nothing, CompaniaInfo.Id)
            Catch ex As Exception
                ' Rethrows the caught exception object without adding any method context, unlike
                ' GetCompaniaInfo.
                Throw ex
            End Try
        End Function
    End Class
End Namespace
