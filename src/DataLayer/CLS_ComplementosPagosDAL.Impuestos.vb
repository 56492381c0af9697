' Saves the tax-related parts of a payment complement as rows in named books, using the base data
' object's InsertinBook and UpdateinBook. These parts are related documents, tax totals,
' withholdings and transferred taxes. Every method takes the same path: it copies an entity's
' properties into a list of CLS_FieldValues name/value pairs, passes that list to the base routine
' with a book name and a connection string, and returns the routine's Integer result unchanged.
' Inserts carry OperacionId. Updates instead start with NUM_DOC taken from the entity's Id and
' pass that Id as the row key. Overloads without a connection string use the inherited
' ConnectionString and can send received complements to the R books, while overloads taking
' ConexionDataBase always write to the standard books.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace DataLayer

    Partial Public Class CLS_ComplementosPagosDAL

        Inherits LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.CLS_BaseDataObject


        ''' <summary>
        ''' Writes the related-document fields to book m_BookName3 and always uses the caller's
        ''' ConexionDataBase, never the inherited ConnectionString.
        ''' </summary>
        Public Function Update3(ByVal Doc As CLS_DoctoRelacionado, ByVal ConexionDataBase As String) As Integer

            ' Any exception raised while building the pairs or inside UpdateinBook is passed to
            ' the caller; nothing is swallowed or retried.
            Try
                Dim Fields_Pairs As New List(Of CLS_FieldValues)
                With Doc
                    ' NUM_DOC holds the row's own Id, flagged ftExtended, and the same Id is
                    ' passed again as the key to UpdateinBook below, so the pair and the key
                    ' always agree.
                    Fields_Pairs.Add(New CLS_FieldValues("NUM_DOC", .Id, ModEnums.FieldType.ftExtended))
                    Fields_Pairs.Add(New CLS_FieldValues("IdDocumento", .IdDocumento))
                    Fields_Pairs.Add(New CLS_FieldValues("Serie", .Serie))
                    Fields_Pairs.Add(New CLS_FieldValues("Folio", .Folio))
                    Fields_Pairs.Add(New CLS_FieldValues("MonedaDR", .MonedaDR))
                    Fields_Pairs.Add(New CLS_FieldValues("TipoCambioDR", .TipoCambioDR))
                    Fields_Pairs.Add(New CLS_FieldValues("MetodoDePagoDR", .MetodoDePagoDR))
                    Fields_Pairs.Add(New CLS_FieldValues("NumParcialidad", .NumParcialidad))
                    Fields_Pairs.Add(New CLS_FieldValues("ImpSaldoAnt", .ImpSaldoAnt))
                    Fields_Pairs.Add(New CLS_FieldValues("ImpPagado", .ImpPagado))
                    Fields_Pairs.Add(New CLS_FieldValues("ImpSaldoInsoluto", .ImpSaldoInsoluto))
                    Fields_Pairs.Add(New CLS_FieldValues("ObjetoImpDR", .ObjetoImpDR))
                End With

                ' Nothing fills UpdateinBook's third argument here and in every other call in this
                ' class.
                Update3 = UpdateinBook(m_BookName3, Fields_Pairs, Nothing, Doc.Id, ConexionDataBase)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        'Si is_eFact_ReceivedCFD indica que se trata de la inserción de un Complemento de Pago Recibido
        Public Function Insert4(ByVal Impuestos As CLS_Impuestos, Optional ByVal Is_eFact_ReceivedCFD As Boolean = False) As Integer

            ' A call with only the entity, or with a Boolean, binds to this overload, and the flag
            ' alone picks the book; both branches use the inherited ConnectionString.
            Try
                Dim Fields_Pairs As New List(Of CLS_FieldValues)

                With Impuestos
                    Fields_Pairs.Add(New CLS_FieldValues("TotalImpuestosRetenidos", .TotalImpuestosRetenidos))
                    Fields_Pairs.Add(New CLS_FieldValues("TotalImpuestosTrasladados", .TotalImpuestosTrasladados))
                    ' OperacionId is written only on insert; both Update4 overloads leave it out,
                    ' so an update never changes it.
                    Fields_Pairs.Add(New CLS_FieldValues("OperacionId", .OperacionId, ModEnums.FieldType.ftExtended))
                End With
                ' For example, Insert4(impuestos, True) writes to m_BookNameR4, while
                ' Insert4(impuestos) takes the default False and writes to m_BookName4.
                If Is_eFact_ReceivedCFD Then
                    Insert4 = InsertinBook(m_BookNameR4, Fields_Pairs, Nothing, ConnectionString)
                Else
                    Insert4 = InsertinBook(m_BookName4, Fields_Pairs, Nothing, ConnectionString)
                End If

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' A call whose second argument is a String binds here, not to the Boolean overload above,
        ''' and this overload always targets m_BookName4, so rows for received complements cannot be
        ''' inserted through it.
        ''' </summary>
        Public Function Insert4(ByVal Impuestos As CLS_Impuestos, ByVal ConexionDataBase As String) As Integer

            Try
                Dim Fields_Pairs As New List(Of CLS_FieldValues)

                With Impuestos
                    Fields_Pairs.Add(New CLS_FieldValues("TotalImpuestosRetenidos", .TotalImpuestosRetenidos))
                    Fields_Pairs.Add(New CLS_FieldValues("TotalImpuestosTrasladados", .TotalImpuestosTrasladados))
                    Fields_Pairs.Add(New CLS_FieldValues("OperacionId", .OperacionId, ModEnums.FieldType.ftExtended))
                End With

                Insert4 = InsertinBook(m_BookName4, Fields_Pairs, Nothing, ConexionDataBase)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Only the two totals are rewritten, always in m_BookName4, so rows stored in m_BookNameR4
        ''' are never reached by this method.
        ''' </summary>
        Public Function Update4(ByVal Impuestos As CLS_Impuestos) As Integer

            Try
                Dim Fields_Pairs As New List(Of CLS_FieldValues)
                With Impuestos
                    ' The row is located by Id, both through this NUM_DOC pair and through the key
                    ' argument to UpdateinBook.
                    Fields_Pairs.Add(New CLS_FieldValues("NUM_DOC", .Id, ModEnums.FieldType.ftExtended))
                    Fields_Pairs.Add(New CLS_FieldValues("TotalImpuestosRetenidos", .TotalImpuestosRetenidos))
                    Fields_Pairs.Add(New CLS_FieldValues("TotalImpuestosTrasladados", .TotalImpuestosTrasladados))
                End With

                ' Uses the inherited ConnectionString; the overload below is the same except that
                ' the caller supplies the connection.
                Update4 = UpdateinBook(m_BookName4, Fields_Pairs, Nothing, Impuestos.Id, ConnectionString)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function Update4(ByVal Impuestos As CLS_Impuestos, ByVal ConexionDataBase As String) As Integer

            ' Builds the same three pairs as the overload above, so a change to the updated fields
            ' has to be made in both.
            Try
                Dim Fields_Pairs As New List(Of CLS_FieldValues)
                With Impuestos
                    Fields_Pairs.Add(New CLS_FieldValues("NUM_DOC", .Id, ModEnums.FieldType.ftExtended))
                    Fields_Pairs.Add(New CLS_FieldValues("TotalImpuestosRetenidos", .TotalImpuestosRetenidos))
                    Fields_Pairs.Add(New CLS_FieldValues("TotalImpuestosTrasladados", .TotalImpuestosTrasladados))
                End With

                Update4 = UpdateinBook(m_BookName4, Fields_Pairs, Nothing, Impuestos.Id, ConexionDataBase)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        'Si is_eFact_ReceivedCFD indica que se trata de la inserción de un Complemento de Pago Recibido
        Public Function Insert5(ByVal Retencion As CLS_Retencion, Optional ByVal Is_eFact_ReceivedCFD As Boolean = False) As Integer

            ' Base is flagged ftExtended like OperacionId, while Impuesto, Importe, Retencion,
            ' TasaOCuota and TipoFactor are passed without a field type.
            Try

                Dim Fields_Pairs As New List(Of CLS_FieldValues)

                With Retencion
                    Fields_Pairs.Add(New CLS_FieldValues("Impuesto", .Impuesto))
                    Fields_Pairs.Add(New CLS_FieldValues("Importe", .Importe))
                    Fields_Pairs.Add(New CLS_FieldValues("OperacionId", .OperacionId, ModEnums.FieldType.ftExtended))
                    Fields_Pairs.Add(New CLS_FieldValues("Base", .Base, ModEnums.FieldType.ftExtended))
                    ' The value comes from the entity's own Retencion property, not from the
                    ' parameter of the same name.
                    Fields_Pairs.Add(New CLS_FieldValues("Retencion", .Retencion))
                    Fields_Pairs.Add(New CLS_FieldValues("TasaOCuota", .TasaOCuota))
                    Fields_Pairs.Add(New CLS_FieldValues("TipoFactor", .TipoFactor))
                End With
                ' A True flag sends the withholding row to m_BookNameR5; otherwise it goes to
                ' m_BookName5, and both use the inherited ConnectionString.
                If Is_eFact_ReceivedCFD Then
                    Insert5 = InsertinBook(m_BookNameR5, Fields_Pairs, Nothing, ConnectionString)
                Else
                    Insert5 = InsertinBook(m_BookName5, Fields_Pairs, Nothing, ConnectionString)
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' This overload has no received flag and always inserts into m_BookName5 on the supplied
        ''' connection, with the same seven pairs as the overload above.
        ''' </summary>
        Public Function Insert5(ByVal Retencion As CLS_Retencion, ByVal ConexionDataBase As String) As Integer

            Try

                Dim Fields_Pairs As New List(Of CLS_FieldValues)

                With Retencion
                    Fields_Pairs.Add(New CLS_FieldValues("Impuesto", .Impuesto))
                    Fields_Pairs.Add(New CLS_FieldValues("Importe", .Importe))
                    Fields_Pairs.Add(New CLS_FieldValues("OperacionId", .OperacionId, ModEnums.FieldType.ftExtended))
                    Fields_Pairs.Add(New CLS_FieldValues("Base", .Base, ModEnums.FieldType.ftExtended))
                    Fields_Pairs.Add(New CLS_FieldValues("Retencion", .Retencion))
                    Fields_Pairs.Add(New CLS_FieldValues("TasaOCuota", .TasaOCuota))
                    Fields_Pairs.Add(New CLS_FieldValues("TipoFactor", .TipoFactor))
                End With
                Insert5 = InsertinBook(m_BookName5, Fields_Pairs, Nothing, ConexionDataBase)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Rewrites every withholding field except OperacionId, so the row keeps the operation it
        ''' was inserted under; it always works in m_BookName5.
        ''' </summary>
        Public Function Update5(ByVal Retencion As CLS_Retencion) As Integer

            Try
                Dim Fields_Pairs As New List(Of CLS_FieldValues)

                With Retencion
                    Fields_Pairs.Add(New CLS_FieldValues("NUM_DOC", .Id, ModEnums.FieldType.ftExtended))
                    Fields_Pairs.Add(New CLS_FieldValues("Impuesto", .Impuesto))
                    Fields_Pairs.Add(New CLS_FieldValues("Importe", .Importe))
                    Fields_Pairs.Add(New CLS_FieldValues("Base", .Base, ModEnums.FieldType.ftExtended))
                    Fields_Pairs.Add(New CLS_FieldValues("Retencion", .Retencion))
                    Fields_Pairs.Add(New CLS_FieldValues("TasaOCuota", .TasaOCuota))
                    Fields_Pairs.Add(New CLS_FieldValues("TipoFactor", .TipoFactor))
                End With

                ' The Id becomes both the NUM_DOC pair and the update key, with the inherited
                ' ConnectionString.
                Update5 = UpdateinBook(m_BookName5, Fields_Pairs, Nothing, Retencion.Id, ConnectionString)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function Update5(ByVal Retencion As CLS_Retencion, ByVal ConexionDataBase As String) As Integer

            ' Same pairs and book as the overload above; only the connection comes from the
            ' caller.
            Try
                Dim Fields_Pairs As New List(Of CLS_FieldValues)

                With Retencion
                    Fields_Pairs.Add(New CLS_FieldValues("NUM_DOC", .Id, ModEnums.FieldType.ftExtended))
                    Fields_Pairs.Add(New CLS_FieldValues("Impuesto", .Impuesto))
                    Fields_Pairs.Add(New CLS_FieldValues("Importe", .Importe))
                    Fields_Pairs.Add(New CLS_FieldValues("Base", .Base, ModEnums.FieldType.ftExtended))
                    Fields_Pairs.Add(New CLS_FieldValues("Retencion", .Retencion))
                    Fields_Pairs.Add(New CLS_FieldValues("TasaOCuota", .TasaOCuota))
                    Fields_Pairs.Add(New CLS_FieldValues("TipoFactor", .TipoFactor))
                End With

                Update5 = UpdateinBook(m_BookName5, Fields_Pairs, Nothing, Retencion.Id, ConexionDataBase)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        'Si is_eFact_ReceivedCFD indica que se trata de la inserción de un Complemento de Pago Recibido
        Public Function Insert6(ByVal Traslado As CLS_Traslado, Optional ByVal Is_eFact_ReceivedCFD As Boolean = False) As Integer

            ' Mirrors Insert5 for transferred taxes: the Traslado property takes the place of
            ' Retencion, and Base and OperacionId are again the fields flagged ftExtended.
            Try
                Dim Fields_Pairs As New List(Of CLS_FieldValues)
                With Traslado
                    Fields_Pairs.Add(New CLS_FieldValues("Impuesto", .Impuesto))
                    Fields_Pairs.Add(New CLS_FieldValues("TipoFactor", .TipoFactor))
                    Fields_Pairs.Add(New CLS_FieldValues("TasaOCuota", .TasaOCuota))
                    Fields_Pairs.Add(New CLS_FieldValues("Importe", .Importe))
                    Fields_Pairs.Add(New CLS_FieldValues("OperacionId", .OperacionId, ModEnums.FieldType.ftExtended))
                    Fields_Pairs.Add(New CLS_FieldValues("Traslado", .Traslado))
                    Fields_Pairs.Add(New CLS_FieldValues("Base", .Base, ModEnums.FieldType.ftExtended))
                End With
                ' A True flag writes the row to m_BookNameR6; the default False writes to
                ' m_BookName6, and both branches use the inherited ConnectionString.
                If Is_eFact_ReceivedCFD Then
                    Insert6 = InsertinBook(m_BookNameR6, Fields_Pairs, Nothing, ConnectionString)
                Else
                    Insert6 = InsertinBook(m_BookName6, Fields_Pairs, Nothing, ConnectionString)
                End If

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' A String second argument binds here, and the row always goes to m_BookName6 on the
        ''' supplied connection.
        ''' </summary>
        Public Function Insert6(ByVal Traslado As CLS_Traslado, ByVal ConexionDataBase As String) As Integer

            Try
                Dim Fields_Pairs As New List(Of CLS_FieldValues)
                With Traslado
                    Fields_Pairs.Add(New CLS_FieldValues("Impuesto", .Impuesto))
                    Fields_Pairs.Add(New CLS_FieldValues("TipoFactor", .TipoFactor))
                    Fields_Pairs.Add(New CLS_FieldValues("TasaOCuota", .TasaOCuota))
                    Fields_Pairs.Add(New CLS_FieldValues("Importe", .Importe))
                    Fields_Pairs.Add(New CLS_FieldValues("OperacionId", .OperacionId, ModEnums.FieldType.ftExtended))
                    Fields_Pairs.Add(New CLS_FieldValues("Traslado", .Traslado))
                    Fields_Pairs.Add(New CLS_FieldValues("Base", .Base, ModEnums.FieldType.ftExtended))
                End With
                ' The list handed over has the same seven pairs as the flagged overload, so a new
                ' transferred-tax field has to be added to both.
                Insert6 = InsertinBook(m_BookName6, Fields_Pairs, Nothing, ConexionDataBase)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

    End Class

End Namespace
