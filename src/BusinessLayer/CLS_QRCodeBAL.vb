' Builds QR-code images for comprobantes and keeps one stored image per comprobante through a
' data-access object. Each BuildQRCode overload formats a query string from the emitter RFC, the
' receiver identifier, the rounded total and the UUID. It encodes that string with the
' ThoughtWorks encoder and returns the image as BMP bytes. The BuildAndInsertQRCode overloads put
' those bytes into a CLS_QRCodeInfo keyed by comprobante id, book id and direction, then hand it
' to Save, which inserts or updates. ConnectionString is written straight into the DAO held in
' m_QRCodeDAL and read back for the company lookup. Most public methods log failures to the
' console and rethrow a plain Exception prefixed with a method label.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityInterfaces
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports ThoughtWorks.QRCode.Codec
Imports System.Text
Imports System.Drawing

Namespace BusinessLayer

    ''' <summary>
    ''' BaseBook de Códigos QR de los Comprobantes
    ''' </summary>
    Public Class CLS_QRCodeBAL

        ''' <summary>
        ''' Book name used by GetBookStructure for both the BookInfo name and the template
        ''' description.
        ''' </summary>
        Public Const BookName As String = "eFact_QRCode"

#Region "Atributos"

        ''' <summary>
        ''' Single DAO created in the constructor and shared by ConnectionString, the DeleteQRCode
        ''' overloads and Save. Other methods create their own DAO instances instead.
        ''' </summary>
        Private m_QRCodeDAL As CLS_QRCodeDAO
        'Consultas del reporte
        Public Const SPComprobanteQRCode As String = "usp_RPT_GetComprobanteQRCode"

#End Region


#Region "CDigotes y destructor"

        ''' <summary>
        ''' The DAO must exist before ConnectionString is touched, because the property reads and
        ''' writes it directly with no null check.
        ''' </summary>
        Public Sub New()
            m_QRCodeDAL = New CLS_QRCodeDAO
        End Sub

#End Region

#Region "Propiedades"

        ''' <summary>
        ''' Pass-through to the shared DAO. Setting it here reaches Save and DeleteQRCode, and the
        ''' BuildQRCode overloads copy it into the company DAO they create.
        ''' </summary>
        Public Property ConnectionString As String
            Get
                Return m_QRCodeDAL.ConnectionString
            End Get
            Set(ByVal value As String)
                m_QRCodeDAL.ConnectionString = value
            End Set
        End Property

#End Region

#Region "Funciones y Procedimientos Públicos"

        ''' <summary>
        ''' Removes the stored QR record for the given comprobante. The DAO decides which keys to
        ''' use, and its integer result is returned unchanged.
        ''' </summary>
        Public Function DeleteQRCode(ComprobanteInfo As CLS_ComprobanteInfo) As Integer
            Return m_QRCodeDAL.DeleteQRCode(ComprobanteInfo)
        End Function

#Region "Overloads"
        ''' <summary>
        ''' Deletes by book id and a single record id. The return value is whatever the DAO reports.
        ''' </summary>
        Public Function DeleteQRCode(BookId As Integer, Id As Integer) As Integer
            Return m_QRCodeDAL.DeleteQRCode(BookId, Id)
        End Function

        ''' <summary>
        ''' Same as the single-id overload, but takes the ids as one string. Its format is left
        ''' entirely to the DAO.
        ''' </summary>
        Public Function DeleteQRCode(BookId As Integer, Ids As String) As Integer
            Return m_QRCodeDAL.DeleteQRCode(BookId, Ids)
        End Function
#End Region
        ''' <summary>
        ''' Guarda o actualiza un registro en el Book de QRCode.
        ''' </summary>
        Public Overloads Function Save(ByVal QRCodeInfo As CLS_QRCodeInfo) As Integer
            ' Existence is checked on the triple (ComprobanteId, ComprobanteBookId, Direction), so
            ' at most one record per triple is written from here. Repeating a save for the same
            ' comprobante overwrites its image instead of adding a second row.
            Try
                If QRCodeInfo IsNot Nothing Then
                    ' Insert runs only when no record exists for the triple; otherwise Update
                    ' runs. Either way the DAO's integer result is returned.
                    If Not m_QRCodeDAL.QRCodeExists(QRCodeInfo.ComprobanteId, QRCodeInfo.ComprobanteBookId, QRCodeInfo.Direction) Then
                        Return m_QRCodeDAL.Insert(QRCodeInfo)
                    Else
                        Return m_QRCodeDAL.Update(QRCodeInfo)
                    End If
                Else
                    ' A Nothing argument is raised inside the Try, so it comes back to the caller
                    ' as "CLS_QRCodeBAL.Save: No recibí…" after being logged.
                    Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función.")
                End If
            Catch ex As Exception
                ' Each failure is rethrown as a new plain Exception carrying only the prefixed
                ' message. Nested calls stack prefixes: a DAO error in Save called from
                ' BuildAndInsertQRCode surfaces as "CLS_QRCodeBAL.BuildAndSaveQRCode:
                ' CLS_QRCodeBAL.Save: <original message>".
                Dim message As String = String.Format("CLS_QRCodeBAL.Save: {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Function

        ''' <summary>
        ''' Reads through a newly created DAO rather than m_QRCodeDAL, so the ConnectionString
        ''' assigned on this instance is not passed to it.
        ''' </summary>
        Public Overloads Function GetEntityObject(ByVal Id As Integer) As CLS_QRCodeInfo
            Dim m_QRCodeDAO As New CLS_QRCodeDAO
            Return m_QRCodeDAO.GetEntityObject(Id)
        End Function
#Region "Overloads"

        ''' <summary>
        ''' Looks up the QR record by the same triple that Save uses to detect an existing row. It
        ''' also uses a fresh DAO that does not receive this instance's ConnectionString.
        ''' </summary>
        Public Overloads Function GetEntityObject(ByVal ComprobanteId As Integer, ByVal ComprobanteBookId As Integer, ByVal Direction As CLS_ComprobanteInfo.eCFDDirection) As CLS_QRCodeInfo
            Dim m_QRCodeDAO As New CLS_QRCodeDAO

            Return m_QRCodeDAO.GetEntityObject(ComprobanteId, ComprobanteBookId, Direction)
        End Function
#End Region

        ''' <summary>
        ''' Assembles the book definition (BookInfo plus a template of three entry fields) and wraps
        ''' it in a CLS_BookStructure for the given assembly name.
        ''' </summary>
        Public Function GetBookStructure(AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure

            Try

                Dim BookInfo As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
                ' Both folio counters start at 1, and the book is created with status Open.
                BookInfo.ActualFolio = 1
                BookInfo.InitialFolio = 1
                ' The last user is taken from the global current-user login, so that login must be
                ' available when this runs.
                BookInfo.LastUser = PROCNASA.[Global].gUsuario.Login
                BookInfo.Name = BookName
                BookInfo.Description = "QR Code de Comprobantes"
                BookInfo.Status = CoreFoundation.eBook.EntityObjects.CLS_BookInfo.eStatus.Open

                ' Field layout: the fields stack vertically at Y = 0, 20 and 40, use letters A, B
                ' and C, and take tab indexes 0, 5 and 10. All are mandatory NUMERO fields of
                ' length 50 in section "E".
                Dim Fields As New CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection

                ' The first field maps to ComprobanteId, the first column of the triple used by
                ' Save.
                Dim F As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                F.Coord_X = 0
                F.Coord_Y = 0
                F.Description = "Comprobante Id:"
                F.FieldName = "ComprobanteId"
                F.FieldType = "NUMERO"
                F.isMandatory = True
                F.Length = 50
                F.Letter = "A"
                F.Read_Only = False
                F.SectionType = "E"c
                F.TabIndex = 0
                ' Only this field has a default value, 1. The other two fields have none set here.
                F.DefaultValue = 1
                Fields.Add(F)

                F = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                F.Coord_X = 0
                F.Coord_Y = 20
                F.Description = "Comprobante Book Id:"
                F.FieldName = "ComprobanteBookId"
                F.FieldType = "NUMERO"
                F.isMandatory = True
                F.Length = 50
                F.Letter = "B"
                F.Read_Only = False
                F.SectionType = "E"c
                ' Tab indexes go up in steps of 5, which leaves room to insert fields between
                ' existing ones without renumbering.
                F.TabIndex = 5
                Fields.Add(F)

                F = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                F.Coord_X = 0
                F.Coord_Y = 40
                F.Description = "Dirección CFD"
                F.FieldName = "Direction"
                F.FieldType = "NUMERO"
                F.isMandatory = True
                F.Length = 50
                F.Letter = "C"
                F.Read_Only = False
                F.SectionType = "E"c
                F.TabIndex = 10
                Fields.Add(F)

                ' The template's description is the book name, and its version comes from
                ' TemplateVersion.
                Dim Template As New CoreFoundation.eBook.BusinessLayer.CLS_Template
                Template.Description = BookInfo.Name
                Template.Fields = Fields
                ' Changing TemplateVersion changes the version stamped on every template this
                ' method builds.
                Template.Version = TemplateVersion
                Return New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, BookInfo, "Book de QRCodes de los comprobantes.", Template)

            Catch ex As Exception
                ' The log prefix reads "GetConfiguracionBookStructure", not the method's own name,
                ' so log searches for this method must use that label.
                Dim message As String = String.Format("CLS_QRCodeBAL.GetConfiguracionBookStructure: {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try

        End Function
        ''' <summary>
        ''' Version string assigned to the template in GetBookStructure.
        ''' </summary>
        Public Const TemplateVersion As String = "3.6.6.8"

        ''' <summary>
        ''' Shared: it needs no instance and creates its own DAO, so no ConnectionString from an
        ''' instance is passed in. The table change itself is done by the DAO.
        ''' </summary>
        Public Shared Sub AlterTableFieldQRCode()
            Dim DAO As New CLS_QRCodeDAO
            DAO.AlterTableFieldQRCode()
        End Sub

        ''' <summary>
        ''' Builds the QR for a CLS_ComprobanteInfo. The emitter RFC comes from the company record
        ''' in the database, and the receiver RFC, total, exchange rate and UUID come from the
        ''' comprobante.
        ''' </summary>
        Public Function BuildQRCode(ComprobanteInfo As CLS_ComprobanteInfo) As Byte()
            Try

                ' The company DAO gets this instance's connection string before GetCompaniaInfo,
                ' so the emitter RFC comes from the same database as the QR records.
                Dim CompaniaBAL As New CoreFoundation.eBook.DataLayer.DefaultBooks.CLS_CompaniaDAO
                CompaniaBAL.ConnectionString = Me.ConnectionString
                Dim CompaniesInfo As CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CompaniaInfo = CompaniaBAL.GetCompaniaInfo()
                ' This overload always rounds to 2 decimals. Only the parameter-based overloads
                ' accept a decimal count.
                Dim NoDecimales As Integer = 2

                ' An exchange rate of 0 is treated as 1, so the total is left unchanged instead of
                ' dividing by zero. Example: Total 1160 with Paridad 20 gives 58. Total 100.456
                ' with Paridad 0 gives 100.456, which rounds to 100.46 and is printed as
                ' "100.460000".
                Dim TotalCFD As Double = ComprobanteInfo.Total / IIf(ComprobanteInfo.Paridad = 0D, 1, ComprobanteInfo.Paridad)

                ' Math.Round's default rounds midpoints to even. The format then pads to six
                ' decimals, so the tt value always shows six digits after the point even though
                ' only two are significant.
                Dim StringQR As String = String.Format("?re={0}&rr={1}&tt={2}&id={3}",
                                                       CompaniesInfo.Rfc,
                                                       ComprobanteInfo.ReceptorRfc,
                                                       Format(Math.Round(TotalCFD, NoDecimales), "#########0.000000"),
                                                       ComprobanteInfo.UUID)


                ' Encoder settings: byte mode, error-correction level M, version 0 (the encoder
                ' chooses the symbol size), and 7 pixels per module. The string is encoded as
                ' UTF-8, and the resulting bitmap is converted to BMP bytes.
                Dim qrCode As Byte() = LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(
                                                                                     New QRCodeEncoder() With {.QRCodeEncodeMode =
                                                                                                                      QRCodeEncoder.ENCODE_MODE.BYTE,
                                                                                                               .QRCodeErrorCorrect =
                                                                                                                      QRCodeEncoder.ERROR_CORRECTION.M,
                                                                                                               .QRCodeVersion = 0,
                                                                                                               .QRCodeScale = 7}.Encode(StringQR,
                                                                                                                                        Encoding.UTF8),
                                                                                                      Imaging.ImageFormat.Bmp)

                Return qrCode

            Catch ex As Exception
                Dim message As String = String.Format("CLS_QRCodeBAL.BuildQRCode: {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Function


        ''' <summary>
        ''' Overload for retention documents. The total is MontoTotOperacion, taken as is with no
        ''' exchange-rate division, and is rounded to 2 decimals.
        ''' </summary>
        Public Function BuildQRCode(ComprobanteInfo As CFDLib.Entities.Retenciones.RetencionesEntity) As Byte()
            Try

                Dim CompaniaBAL As New CoreFoundation.eBook.DataLayer.DefaultBooks.CLS_CompaniaDAO
                CompaniaBAL.ConnectionString = Me.ConnectionString
                Dim CompaniesInfo As CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CompaniaInfo = CompaniaBAL.GetCompaniaInfo()
                Dim NoDecimales As Integer = 2
                ' No exchange-rate adjustment is made here, unlike the CLS_ComprobanteInfo
                ' overload.
                Dim TotalCFD As Double = ComprobanteInfo.Totales.MontoTotOperacion

                Dim StringQR As String = ""
                ' The nationality comparison upper-cases the value first, so "nacional" and
                ' "Nacional" both match. A Nothing nationality makes ToUpper throw, which surfaces
                ' as the wrapped BuildQRCode error.
                If String.Equals(ComprobanteInfo.Receptor.Nacionalidad.ToUpper(), "NACIONAL") Then
                    StringQR = String.Format("?re={0}&rr={1}&tt={2}&id={3}",
                                                       CompaniesInfo.Rfc,
                                                       IIf(Not String.IsNullOrEmpty(ComprobanteInfo.Receptor.Nacional.RFCRecep),
                                                           ComprobanteInfo.Receptor.Nacional.RFCRecep,
                                                           "XAXX010101000"),
                                                       Format(Math.Round(TotalCFD, NoDecimales), "#########0.000000"),
                                                       ComprobanteInfo.Retenciones.UUID)
                Else
                    ' Any nationality other than NACIONAL uses the key nr with the foreign tax
                    ' registration number instead of rr with an RFC.
                    StringQR = String.Format("?re={0}&nr={1}&tt={2}&id={3}",
                                                       CompaniesInfo.Rfc,
                                                       ComprobanteInfo.Receptor.Extranjero.NumRegIdTrib,
                                                       Format(Math.Round(TotalCFD, NoDecimales), "#########0.000000"),
                                                       ComprobanteInfo.Retenciones.UUID)
                End If

                Dim qrCode As Byte() = LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(
                                                                                     New QRCodeEncoder() With {.QRCodeEncodeMode =
                                                                                                                      QRCodeEncoder.ENCODE_MODE.BYTE,
                                                                                                               .QRCodeErrorCorrect =
                                                                                                                      QRCodeEncoder.ERROR_CORRECTION.M,
                                                                                                               .QRCodeVersion = 0,
                                                                                                               .QRCodeScale = 7}.Encode(StringQR,
                                                                                                                                        Encoding.UTF8),
                                                                                                      Imaging.ImageFormat.Bmp)

                Return qrCode

            Catch ex As Exception
                Dim message As String = String.Format("CLS_QRCodeBAL.BuildQRCode: {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Function

        ''' <summary>
        ''' Parameter-based overload. The emitter RFC is read from the company record, the receiver
        ''' RFC comes from the RFC argument, and the caller chooses the decimal count.
        ''' </summary>
        Public Function BuildQRCode(Total As Double, Paridad As Double, VersionSAT As String, DigitalSeal As String, RFC As String, UUID As String, NoDecimalesCFD As Integer) As Byte()
            Try

                Dim DefaultSipapiURLQR As String = "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx"
                Dim CompaniaBAL As New CoreFoundation.eBook.DataLayer.DefaultBooks.CLS_CompaniaDAO
                CompaniaBAL.ConnectionString = Me.ConnectionString
                Dim CompaniesInfo As CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CompaniaInfo = CompaniaBAL.GetCompaniaInfo()
                ' Rounding uses the caller's NoDecimalesCFD. With 0, for example, 58.4 becomes 58
                ' and is printed as "58.000000".
                Dim NoDecimales As Integer = NoDecimalesCFD

                ' Same zero-guard as the entity overload: Paridad 0 divides by 1, so Total passes
                ' through unchanged.
                Dim TotalCFD As Double = Total / IIf(Paridad = 0D, 1, Paridad)

                Dim StringQR As String
                ' Only an exact VersionSAT of "3.3" takes the longer form. Any other value,
                ' including Nothing, falls to the short query string.
                If VersionSAT = "3.3" Then
                    StringQR = String.Format("{0}?id={1}&re={2}&rr={3}&tt={4}&fe={5}",
                                                           DefaultSipapiURLQR,
                                                           UUID,
                                                           CompaniesInfo.Rfc,
                                                           RFC,
                                                           Format(Math.Round(TotalCFD, NoDecimales), "#########0.000000"),
                                                           DigitalSeal.Substring(DigitalSeal.Length - 8))
                Else
                    ' Short form with no base address and no seal fragment. DigitalSeal is not
                    ' read on this path, so it may be Nothing here.
                    StringQR = String.Format("?re={0}&rr={1}&tt={2}&id={3}",
                                                           CompaniesInfo.Rfc,
                                                           RFC,
                                                           Format(Math.Round(TotalCFD, NoDecimales), "#########0.000000"),
                                                           UUID)
                End If

                Dim qrCode As Byte() = LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(
                                                                                     New QRCodeEncoder() With {.QRCodeEncodeMode =
                                                                                                                      QRCodeEncoder.ENCODE_MODE.BYTE,
                                                                                                               .QRCodeErrorCorrect =
                                                                                                                      QRCodeEncoder.ERROR_CORRECTION.M,
                                                                                                               .QRCodeVersion = 0,
                                                                                                               .QRCodeScale = 7}.Encode(StringQR,
                                                                                                                                        Encoding.UTF8),
                                                                                                      Imaging.ImageFormat.Bmp)

                Return qrCode

            Catch ex As Exception
                Dim message As String = String.Format("CLS_QRCodeBAL.BuildQRCode: {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Function


        ''' <summary>
        ''' Like the previous overload, but both RFCs come from the arguments, so the emitter RFC in
        ''' the string does not depend on the company record.
        ''' </summary>
        Public Function BuildQRCode(Total As Double, Paridad As Double, VersionSAT As String, DigitalSeal As String, RFCEmisor As String, RFCReceptor As String, UUID As String, NoDecimalesCFD As Integer) As Byte()
            Try

                Dim DefaultSipapiURLQR As String = "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx"
                Dim CompaniaBAL As New CoreFoundation.eBook.DataLayer.DefaultBooks.CLS_CompaniaDAO
                CompaniaBAL.ConnectionString = Me.ConnectionString
                Dim CompaniesInfo As CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CompaniaInfo = CompaniaBAL.GetCompaniaInfo()
                Dim NoDecimales As Integer = NoDecimalesCFD

                Dim TotalCFD As Double = Total / IIf(Paridad = 0D, 1, Paridad)

                Dim StringQR As String
                ' The 3.3 form ends with fe, the last 8 characters of DigitalSeal. A seal shorter
                ' than 8 characters, or Nothing, makes Substring throw, and this surfaces as the
                ' wrapped BuildQRCode error.
                If VersionSAT = "3.3" Then
                    StringQR = String.Format("{0}?id={1}&re={2}&rr={3}&tt={4}&fe={5}",
                                                           DefaultSipapiURLQR,
                                                           UUID,
                                                           RFCEmisor,
                                                           RFCReceptor,
                                                           Format(Math.Round(TotalCFD, NoDecimales), "#########0.000000"),
                                                           DigitalSeal.Substring(DigitalSeal.Length - 8))
                Else
                    ' Same short form as the other overloads, built from the passed RFCs.
                    StringQR = String.Format("?re={0}&rr={1}&tt={2}&id={3}",
                                                           RFCEmisor,
                                                           RFCReceptor,
                                                           Format(Math.Round(TotalCFD, NoDecimales), "#########0.000000"),
                                                           UUID)
                End If
                Dim qrCode As Byte() = LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(
                                                                                     New QRCodeEncoder() With {.QRCodeEncodeMode =
                                                                                                                      QRCodeEncoder.ENCODE_MODE.BYTE,
                                                                                                               .QRCodeErrorCorrect =
                                                                                                                      QRCodeEncoder.ERROR_CORRECTION.M,
                                                                                                               .QRCodeVersion = 0,
                                                                                                               .QRCodeScale = 7}.Encode(StringQR,
                                                                                                                                        Encoding.UTF8),
                                                                                                      Imaging.ImageFormat.Bmp)

                Return qrCode

            Catch ex As Exception
                Dim message As String = String.Format("CLS_QRCodeBAL.BuildQRCode: {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Function

        ''' <summary>
        ''' Builds the QR for an already-loaded comprobante and saves it under that comprobante's id
        ''' and book id.
        ''' </summary>
        Public Function BuildAndInsertQRCode(ComprobanteInfo As CLS_ComprobanteInfo) As Boolean
            Try
                If ComprobanteInfo IsNot Nothing Then

                    Dim QRCodeInfo As New CLS_QRCodeInfo
                    QRCodeInfo.ComprobanteBookId = ComprobanteInfo.ComprobanteBookId
                    QRCodeInfo.ComprobanteId = ComprobanteInfo.Id
                    ' Every BuildAndInsertQRCode overload stores the direction FacturasEmitidas,
                    ' so records for other directions are never written by these methods.
                    QRCodeInfo.Direction = CLS_ComprobanteInfo.eCFDDirection.FacturasEmitidas
                    QRCodeInfo.QRCode = BuildQRCode(ComprobanteInfo)

                    ' Guards against a Nothing result from the image conversion before anything is
                    ' saved. Because it is inside the Try, it is rethrown with the
                    ' BuildAndSaveQRCode prefix.
                    If QRCodeInfo.QRCode Is Nothing Then Throw New Exception("No pude generar el QRCode de esta factura.")

                    ' Save's integer result is ignored. Returning True means only that no
                    ' exception was raised.
                    Me.Save(QRCodeInfo)
                    Return True
                Else
                    ' A Nothing comprobante is rejected inside the Try, so the caller sees
                    ' "CLS_QRCodeBAL.BuildAndSaveQRCode: No recibí…".
                    Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función.")
                End If
            Catch ex As Exception
                ' The log label reads "BuildAndSaveQRCode" in every BuildAndInsertQRCode overload,
                ' not the method's real name.
                Dim message As String = String.Format("CLS_QRCodeBAL.BuildAndSaveQRCode: {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Function

        ''' <summary>
        ''' Retention variant. The keys come from Retenciones.BookId and Retenciones.Id, so
        ''' Retenciones must be set on the entity.
        ''' </summary>
        Public Function BuildAndInsertQRCode(ComprobanteInfo As CFDLib.Entities.Retenciones.RetencionesEntity) As Boolean
            Try
                If ComprobanteInfo IsNot Nothing Then

                    Dim QRCodeInfo As New CLS_QRCodeInfo
                    QRCodeInfo.ComprobanteBookId = ComprobanteInfo.Retenciones.BookId
                    QRCodeInfo.ComprobanteId = ComprobanteInfo.Retenciones.Id
                    QRCodeInfo.Direction = CLS_ComprobanteInfo.eCFDDirection.FacturasEmitidas
                    QRCodeInfo.QRCode = BuildQRCode(ComprobanteInfo)

                    If QRCodeInfo.QRCode Is Nothing Then Throw New Exception("No pude generar el QRCode de esta factura.")

                    Me.Save(QRCodeInfo)
                    Return True
                Else
                    Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función.")
                End If
            Catch ex As Exception
                Dim message As String = String.Format("CLS_QRCodeBAL.BuildAndSaveQRCode: {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Function

        ''' <summary>
        ''' Loads the comprobante by its keys first, then builds the QR from the loaded data. The
        ''' stored record still uses the key arguments passed in, not values read back from the
        ''' loaded comprobante.
        ''' </summary>
        Public Function BuildAndInsertQRCode(ComprobanteBookId As Integer, ComprobanteId As Integer) As Boolean
            Try
                ' Both ids must be positive. Zero or negative values are rejected before any
                ' lookup.
                If ComprobanteBookId > 0 AndAlso ComprobanteId > 0 Then

                    ' The comprobante BAL is created without passing this instance's
                    ' ConnectionString.
                    Dim CFDBAL As New CLS_ComprobanteBAL
                    Dim ComprobanteInfo As New CLS_ComprobanteInfo
                    ComprobanteInfo.Id = ComprobanteId
                    ComprobanteInfo.ComprobanteBookId = ComprobanteBookId
                    ' GetComprobante is handed a shell holding only the id and book id. Its result
                    ' replaces the shell and feeds BuildQRCode, so the loaded comprobante must
                    ' carry Total, Paridad, ReceptorRfc and UUID.
                    ComprobanteInfo = CFDBAL.GetComprobante(ComprobanteInfo)

                    Dim QRCodeInfo As New CLS_QRCodeInfo
                    ' The record is keyed by the method's arguments, which match the ids used for
                    ' the lookup above.
                    QRCodeInfo.ComprobanteBookId = ComprobanteBookId
                    QRCodeInfo.ComprobanteId = ComprobanteId
                    QRCodeInfo.Direction = CLS_ComprobanteInfo.eCFDDirection.FacturasEmitidas
                    QRCodeInfo.QRCode = BuildQRCode(ComprobanteInfo)

                    If QRCodeInfo.QRCode Is Nothing Then Throw New Exception("No pude generar el QRCode de esta factura.")

                    Me.Save(QRCodeInfo)
                    Return True
                Else
                    Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función.")
                End If
            Catch ex As Exception
                Dim message As String = String.Format("CLS_QRCodeBAL.BuildAndSaveQRCode: {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Function

        ''' <summary>
        ''' Stores a QR built from raw values with a single receiver RFC. The emitter RFC comes from
        ''' the company record. The ids must be positive.
        ''' </summary>
        Public Function BuildAndInsertQRCode(BookId As Integer, Id As Integer, Total As Double, Paridad As Double, VersionSAT As String, DigitalSeal As String, RFC As String, UUID As String, NoDecimalesCFD As Integer) As Boolean
            Try
                If BookId > 0 AndAlso Id > 0 Then

                    Dim QRCodeInfo As New CLS_QRCodeInfo
                    QRCodeInfo.ComprobanteBookId = BookId
                    QRCodeInfo.ComprobanteId = Id
                    QRCodeInfo.Direction = CLS_ComprobanteInfo.eCFDDirection.FacturasEmitidas
                    ' Delegates to the seven-argument BuildQRCode, so VersionSAT "3.3" needs a
                    ' DigitalSeal of at least 8 characters.
                    QRCodeInfo.QRCode = BuildQRCode(Total, Paridad, VersionSAT, DigitalSeal, RFC, UUID, NoDecimalesCFD)

                    If QRCodeInfo.QRCode Is Nothing Then Throw New Exception("No pude generar el QRCode de esta factura.")

                    Me.Save(QRCodeInfo)
                    Return True
                Else
                    Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función.")
                End If
            Catch ex As Exception
                Dim message As String = String.Format("CLS_QRCodeBAL.BuildAndSaveQRCode: {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Function

        ''' <summary>
        ''' Same as the previous overload, except that both RFCs come from the caller and are passed
        ''' through.
        ''' </summary>
        Public Function BuildAndInsertQRCode(BookId As Integer, Id As Integer, Total As Double, Paridad As Double, VersionSAT As String, DigitalSeal As String, RFCEmisor As String, RFCReceptor As String, UUID As String, NoDecimalesCFD As Integer) As Boolean
            Try
                If BookId > 0 AndAlso Id > 0 Then

                    Dim QRCodeInfo As New CLS_QRCodeInfo
                    QRCodeInfo.ComprobanteBookId = BookId
                    QRCodeInfo.ComprobanteId = Id
                    QRCodeInfo.Direction = CLS_ComprobanteInfo.eCFDDirection.FacturasEmitidas
                    ' Delegates to the eight-argument BuildQRCode. Any of its exceptions is
                    ' wrapped again here, so the message carries two prefixes.
                    QRCodeInfo.QRCode = BuildQRCode(Total, Paridad, VersionSAT, DigitalSeal, RFCEmisor, RFCReceptor, UUID, NoDecimalesCFD)

                    If QRCodeInfo.QRCode Is Nothing Then Throw New Exception("No pude generar el QRCode de esta factura.")

                    Me.Save(QRCodeInfo)
                    Return True
                Else
                    Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función.")
                End If
            Catch ex As Exception
                Dim message As String = String.Format("CLS_QRCodeBAL.BuildAndSaveQRCode: {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Function

        ''' <summary>
        ''' Uses a fresh DAO, without this instance's ConnectionString, and returns its check result
        ''' directly with no Try wrapper, so any DAO exception reaches the caller unchanged.
        ''' </summary>
        Public Function VerifyQRCodeProcedure() As Boolean
            Dim dao As New CLS_QRCodeDAO
            Return dao.VerifyQRCodeProcedure
        End Function

#End Region

    End Class

End Namespace
