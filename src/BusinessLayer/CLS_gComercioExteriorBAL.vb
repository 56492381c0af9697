' Builds the three book definitions for the comercio exterior complement and forwards data work to
' a DAO created in the constructor. GetBookStructure, GetBookStructure2 and GetBookStructure3 each
' pair a CLS_BookInfo with a CLS_Template. Each template's field list comes from its own private
' builder, so the three books share module name, version and title but not their fields. The
' connection string is held only by the DAO, so set it through ConnectionString before calling
' DeleteComercioExterior or any DAO-backed method. The Save methods copy the id the DAO returns
' back onto the entity they were given, so the caller's object carries its new key.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos

Namespace BusinessLayer
''' <summary>
''' Mostly public state and pass-through members around one DAO instance. The real work is in the
''' three template builders, which decide what each book's screen shows, in what order and with what
''' limits, and in DeleteComercioExterior, which runs SQL directly instead of going through the DAO.
''' </summary>
Public Class CLS_gComercioExteriorBAL

    ''' <summary>
    ''' Every data call in this class goes through this one DAO instance, including the
    ''' ConnectionString property. It is public and writable, so assigning a different instance
    ''' redirects all later calls and drops any connection string set on the old one.
    ''' </summary>
    Public _ComercioExteriorDAO As LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.CLS_gComercioExteriorDAO
    ''' <summary>
    ''' Copied into the Version of each template built by the three GetBookStructure methods. It is
    ''' read straight from this field rather than through an overridable property, so a subclass
    ''' changes it only by assigning the field.
    ''' </summary>
    Public _Version As String = "4.5.2.1"
    ''' <summary>
    ''' Read once from the project resources when the object is created. It reaches each
    ''' CLS_BookInfo as ModuleName through the overridable Modulo property.
    ''' </summary>
    Public _Modulo As String = My.Resources.AssemblyName
    ''' <summary>
    ''' One name for each of the three books. Each GetBookStructure variant uses its name as both
    ''' the book's Name and Description and as the template Description, through the matching
    ''' BookName property.
    ''' </summary>
    Public _BookName As String = "gComercioExterior"
    Public _BookName2 As String = "gComercioExteriorMercancia"
    Public _BookName3 As String = "gMercanciaDescripcionEspecifica"
    ''' <summary>
    ''' These fields are declared without a type, so they are held as Object. The typed FieldName
    ''' properties below convert them back on return. Inside this class, the template builders only
    ''' reach them through those properties.
    ''' </summary>
    Public m_FieldName = New CLS_ComercioExteriorInfo.FieldNames
    Public m_FieldName2 = New CLS_Mercancia.FieldNames
    Public m_FieldName3 = New CLS_DescripcionEspecifica.FieldNames
    ''' <summary>
    ''' The Emisor, Propietario, Receptor, Destinatario and the three Domicilio name sets below feed
    ''' only the first book's template. That single template flattens all of these parties and
    ''' addresses into one field list.
    ''' </summary>
    Public m_FieldName4 = New CLS_Emisor.FieldNames
    Public m_FieldName5 = New CLS_Propietario.FieldNames
    Public m_FieldName6 = New CLS_Receptor.FieldNames
    Public m_FieldName7 = New CLS_Destinatario.FieldNames
    Public m_FieldName8 = New CLS_DomicilioEmisor.FieldNames
    Public m_FieldName9 = New CLS_DomicilioReceptor.FieldNames
    Public m_FieldName10 = New CLS_DomicilioDestinatario.FieldNames


    ''' <summary>
    ''' Creates the DAO before anything else can run. Every property and method that touches data
    ''' assumes this instance exists, so a subclass constructor must not skip it.
    ''' </summary>
    Public Sub New()
        _ComercioExteriorDAO = New LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.CLS_gComercioExteriorDAO()
    End Sub

    ''' <summary>
    ''' Pure delegation. The arguments go to the DAO in the same order, book id first and operation
    ''' id second, and the DAO's list is returned unchanged, as is any exception it throws.
    ''' </summary>
    Public Function GetComplementoByOperationId(ByVal OperationBookId As Integer, ByVal OperationId As Integer) As List(Of CLS_ComercioExteriorInfo)
        Return _ComercioExteriorDAO.GetComplementoByOperationId(OperationBookId, OperationId)
    End Function

    ''' <summary>
    ''' Nothing is stored here. Get and Set both read and write the DAO's own property, so the value
    ''' follows the DAO instance currently in _ComercioExteriorDAO.
    ''' </summary>
    Public Property ConnectionString As String
        Get
            Return _ComercioExteriorDAO.ConnectionString
        End Get
        Set(ByVal value As String)
            _ComercioExteriorDAO.ConnectionString = value
        End Set
    End Property


    ''' <summary>
    ''' Declared without an As clause, so callers receive the DAO typed as Object and must cast it
    ''' or use late binding to reach its members.
    ''' </summary>
    Public Overridable ReadOnly Property ComercioExteriorDAO
        Get
            Return _ComercioExteriorDAO
        End Get
    End Property
    ''' <summary>
    ''' GetBookStructure reads the book name through this overridable property, not the field. A
    ''' subclass override therefore changes the book's Name, its Description and the template
    ''' Description together.
    ''' </summary>
    Public Overridable ReadOnly Property BookName() As String
        Get
            Return _BookName
        End Get
    End Property
    Public Overridable ReadOnly Property BookName2() As String
        Get
            Return _BookName2
        End Get
    End Property
    Public Overridable ReadOnly Property BookName3() As String
        Get
            Return _BookName3
        End Get
    End Property
    ''' <summary>
    ''' FieldNames and FieldName return the same m_FieldName instance, and the same holds for the 2
    ''' and 3 pairs. Either accessor reaches the same name set.
    ''' </summary>
    Public Overridable ReadOnly Property FieldNames() As CLS_ComercioExteriorInfo.FieldNames
        Get
            Return m_FieldName
        End Get
    End Property
    Public Overridable ReadOnly Property FieldNames2() As CLS_Mercancia.FieldNames
        Get
            Return m_FieldName2
        End Get
    End Property
    Public Overridable ReadOnly Property FieldNames3() As CLS_DescripcionEspecifica.FieldNames
        Get
            Return m_FieldName3
        End Get
    End Property
    ''' <summary>
    ''' Inside the builders' With blocks, .FieldName is the template field's own member, while an
    ''' unqualified FieldName resolves to this property. For example, .FieldName = FieldName.Version
    ''' stores the Version key from the comercio exterior name set.
    ''' </summary>
    Public Overridable ReadOnly Property FieldName() As CLS_ComercioExteriorInfo.FieldNames
        Get
            Return m_FieldName
        End Get
    End Property

    Public Overridable ReadOnly Property FieldName2() As CLS_Mercancia.FieldNames
        Get
            Return m_FieldName2
        End Get
    End Property
    Public Overridable ReadOnly Property FieldName3() As CLS_DescripcionEspecifica.FieldNames
        Get
            Return m_FieldName3
        End Get
    End Property
    ''' <summary>
    ''' Used once, for the emisor CURP field at tab index 12 of the first template.
    ''' </summary>
    Public Overridable ReadOnly Property FieldName4() As CLS_Emisor.FieldNames
        Get
            Return m_FieldName4
        End Get
    End Property
    ''' <summary>
    ''' Supplies the two propietario fields at tab indexes 53 and 54, the last fields of the first
    ''' template.
    ''' </summary>
    Public Overridable ReadOnly Property FieldName5() As CLS_Propietario.FieldNames
        Get
            Return m_FieldName5
        End Get
    End Property
    ''' <summary>
    ''' Supplies the receptor CURP and NumRegIdTrib fields at tab indexes 13 and 14. Of the two,
    ''' only NumRegIdTrib is mandatory.
    ''' </summary>
    Public Overridable ReadOnly Property FieldName6() As CLS_Receptor.FieldNames
        Get
            Return m_FieldName6
        End Get
    End Property
    ''' <summary>
    ''' Supplies the four destinatario fields at tab indexes 15 to 18: NumRegIdTrib, Rfc, Curp and
    ''' Nombre. All four are optional.
    ''' </summary>
    Public Overridable ReadOnly Property FieldName7() As CLS_Destinatario.FieldNames
        Get
            Return m_FieldName7
        End Get
    End Property
    ''' <summary>
    ''' Supplies the emisor address block at tab indexes 33 to 42.
    ''' </summary>
    Public Overridable ReadOnly Property FieldName8() As CLS_DomicilioEmisor.FieldNames
        Get
            Return m_FieldName8
        End Get
    End Property
    ''' <summary>
    ''' Supplies the receptor address block at tab indexes 43 to 52.
    ''' </summary>
    Public Overridable ReadOnly Property FieldName9() As CLS_DomicilioReceptor.FieldNames
        Get
            Return m_FieldName9
        End Get
    End Property
    ''' <summary>
    ''' Supplies the destinatario address block at tab indexes 19 to 28.
    ''' </summary>
    Public Overridable ReadOnly Property FieldName10() As CLS_DomicilioDestinatario.FieldNames
        Get
            Return m_FieldName10
        End Get
    End Property

    ''' <summary>
    ''' Overridable, so a subclass can put all three books under another module without touching the
    ''' resource value stored in _Modulo.
    ''' </summary>
    Public Overridable ReadOnly Property Modulo() As String
        Get
            Return _Modulo
        End Get
    End Property


    ''' <summary>
    ''' Builds the first book's definition from scratch on every call. Each call gets new
    ''' CLS_BookInfo, CLS_Template and field collection objects, so changes a caller makes to one
    ''' result do not leak into the next.
    ''' </summary>
    Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
        ' Starts as Nothing, but every failure in the Try is rethrown. A Nothing return can only
        ' come from CLS_BookStructure itself, not from an exception path here.
        Dim m_BookStructure As CLS_BookStructure = Nothing
        Dim m_Book As CLS_BookInfo
        Dim m_Template As CLS_Template

        Try

            m_Book = New CLS_BookInfo
            ' Name and Description both take the BookName value. IsForModule is set to True, and
            ' ModuleName ties the book to the value from Modulo.
            With m_Book
                .Description = BookName
                .IsForModule = True
                .Name = BookName
                .IsForModule = True
                .ModuleName = Modulo
            End With

            ' The template carries the same description as the book, the version from _Version and
            ' the field list from GetTemplateFieldCollection.
            m_Template = New CLS_Template
            'clase plantilla
            With m_Template
                .Description = BookName
                ' Builds the full 54-field list. Any exception it raises reaches the Catch below
                ' already stripped down to its message.
                .Fields = GetTemplateFieldCollection()
                .Version = _Version
            End With

            ' The third argument is the same fixed title string in all three GetBookStructure
            ' methods. Only the book and template objects differ between the three books.
            m_BookStructure = New CLS_BookStructure(AssemblyName, m_Book, "gComplemento Comercio Exterior", m_Template)

        Catch ex As exception
            ' Keeps the original exception as InnerException and prefixes its message. For
            ' example, a failure with message "X" inside the builder arrives here as a new
            ' Exception("X") and leaves as "GetBookStructure: X".
            Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
        End Try
        Return m_BookStructure
    End Function

    ''' <summary>
    ''' Returns the first book's fields in tab order. Every field's Coord_Y is 20 times its
    ''' TabIndex, so TabIndex 10 sits at Y 200 and the last field, 54, at Y 1080. All fields use
    ''' Width 112, and all except three use Coord_X 5. Description is always set equal to FieldName,
    ''' so the visible label is the field key itself. To insert a field, shift the TabIndex and
    ''' Coord_Y of every field after it to keep that spacing.
    ''' </summary>
    Private Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
        Try
            ' The collection's order is the order of the Add calls below, which matches TabIndex
            ' from 1 upward. Reordering the blocks changes the field order even if the TabIndex
            ' values are left alone.
            Dim field As CLS_Template_Field_Collection = New CLS_Template_Field_Collection()
            Dim objField As CLS_Template_Fields = New CLS_Template_Fields()

            ' Each field gets a new CLS_Template_Fields before its With block. Reusing one
            ' instance would make every collection entry point at the same object, and they would
            ' all end up with the last block's values.
            objField = New CLS_Template_Fields()
            With objField
                ' Version is mandatory but Read_Only, with DefaultValue "1.0". The value comes
                ' from the default rather than from the user.
                .Coord_X = 5
                .Coord_Y = 20
                .Description = FieldName.Version
                .FieldName = FieldName.Version
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 50
                .isMandatory = True
                .Letter = ""
                .Read_Only = True
                .SectionType = "E"c
                .TabIndex = 1
                .Width = 112
                .DefaultValue = "1.0"
                .Documentation = "Version del complemento."
            End With
            field.Add(objField)

            ' TipoOperacion is mandatory and limited to Length 1, so it holds a single-character
            ' code like the ones listed in its Documentation text.
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 40
                .Description = FieldName.TipoOperacion
                .FieldName = FieldName.TipoOperacion
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 1
                .isMandatory = True
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 2
                .Width = 112
                .Documentation = "Atributo requerido que indica el tipo de operación de comercio exterior que se realiza, puede ser importación o exportación, A = exportación de servicios. 2 = exportación."
            End With
            field.Add(objField)

            ' ClaveDePedimento is optional text limited to 2 characters.
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 60
                .Description = FieldName.ClaveDePedimento
                .FieldName = FieldName.ClaveDePedimento
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 2
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 3
                .Width = 112
                .Documentation = "Atributo que indica la clave de pedimento que se haya declarado conforme al apéndice 2 del anexo 22 de las reglas generales de comercio exterior."
            End With
            field.Add(objField)

            ' CertificadoOrigen is typed NUMERO with Length 1, which fits the single-digit 0 or 1
            ' values described in its Documentation.
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 80
                .Description = FieldName.CertificadoOrigen
                .FieldName = FieldName.CertificadoOrigen
                .FieldType = "NUMERO"
                .Hide = False
                .Length = 1
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 4
                .Width = 112
                .Documentation = "Atributo derivado de la excepción de certificados de Origen de los Tratados de Libre Comercio que ha celebrado México con diversos países. 0 = No Funge como certificado de origen 1 = Funge como certificado de origen."
            End With
            field.Add(objField)

            ' NumCertificadoOrigen allows 40 characters, the same limit used for NumRegIdTrib
            ' fields later in this list.
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 100
                .Description = FieldName.NumCertificadoOrigen
                .FieldName = FieldName.NumCertificadoOrigen
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 40
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 5
                .Width = 112
                .Documentation = "Atributo opcional para expresar el folio del certificado de origen o el folio fiscal del CFDI con el que se pagó la expedición del certificado de origen."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 120
                .Description = FieldName.NumeroExportadorConfiable
                .FieldName = FieldName.NumeroExportadorConfiable
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 50
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 6
                .Width = 112
                .Documentation = "Atributo opcional que indica el número de exportador confiable, conforme al artículo 22 del Anexo 1 del Tratado de Libre Comercio con la Asociación Europea y a la Decisión de la Comunidad Europea."
            End With
            field.Add(objField)

            ' Incoterm is limited to 3 characters, matching a three-letter clave.
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 140
                .Description = FieldName.Incoterm
                .FieldName = FieldName.Incoterm
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 3
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 7
                .Width = 112
                .Documentation = "Atributo que indica la clave del INCOTERM aplicable a la factura."
            End With
            field.Add(objField)

            ' Subdivision follows the same single-digit numeric pattern as CertificadoOrigen:
            ' NUMERO type, Length 1, optional.
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 160
                .Description = FieldName.Subdivision
                .FieldName = FieldName.Subdivision
                .FieldType = "NUMERO"
                .Hide = False
                .Length = 1
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 8
                .Width = 112
                .Documentation = "Atributo que indica si la factura tiene o no subdivisión. Valores posibles:0 - no tiene subdivisión,1 - si tiene subdivisión."
            End With
            field.Add(objField)

            ' Observaciones allows 300 characters, the largest length in this template next to the
            ' destinatario Nombre field.
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 180
                .Description = FieldName.Observaciones
                .FieldName = FieldName.Observaciones
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 300
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 9
                .Width = 112
                .Documentation = "Atributo opcional en caso de ingresar alguna información adicional, como alguna leyenda que debe incluir el CFDI."
            End With
            field.Add(objField)

            ' TipoCambioUSD and TotalUSD are numeric with Length 50. Nothing here sets decimal
            ' places or a range, so any such checks happen wherever the template is consumed.
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 200
                .Description = FieldName.TipoCambioUSD
                .FieldName = FieldName.TipoCambioUSD
                .FieldType = "NUMERO"
                .Hide = False
                .Length = 50
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 10
                .Width = 112
                .Documentation = "Atributo que indica el número de pesos mexicanos que equivalen a un dólar de Estados Unidos, de acuerdo al artículo 20 del Código Fiscal de la Federación."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 220
                .Description = FieldName.TotalUSD
                .FieldName = FieldName.TotalUSD
                .FieldType = "NUMERO"
                .Hide = False
                .Length = 50
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 11
                .Width = 112
                .Documentation = "Atributo que indica el importe total del comprobante en dólares de Estados Unidos."
            End With
            field.Add(objField)

            '***EMISOR***
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 240
                .Description = FieldName4.Curp
                .FieldName = FieldName4.Curp
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 18
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 12
                .Width = 112
                .Documentation = "Atributo opcional para expresar la CURP del emisor del CFDI cuando es una persona física."
            End With
            field.Add(objField)

            '***RECEPTOR***
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 260
                .Description = FieldName6.Curp
                .FieldName = FieldName6.Curp
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 18
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 13
                .Width = 112
                .Documentation = "Atributo opcional para expresar la CURP del receptor del CFDI cuando es una persona física."
            End With
            field.Add(objField)

            ' Receptor NumRegIdTrib is one of six mandatory fields in this template. The others
            ' are Version, TipoOperacion and the three Calle fields.
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 280
                .Description = FieldName6.NumRegIdTrib
                .FieldName = FieldName6.NumRegIdTrib
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 40
                .isMandatory = True
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 14
                .Width = 112
                .Documentation = "Atributo requerido para incorporar el número de identificación o registro fiscal del país de residencia para efectos fiscales del receptor del CFDI."
            End With
            field.Add(objField)

            '***DESTINATARIO***
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 300
                .Description = FieldName7.NumRegIdTrib
                .FieldName = FieldName7.NumRegIdTrib
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 40
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 15
                .Width = 112
                .Documentation = "Atributo opcional para incorporar el número de identificación o registro fiscal del país de residencia para efectos fiscales del destinatario de la mercancía exportada."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 320
                .Description = FieldName7.Rfc
                .FieldName = FieldName7.Rfc
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 13
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 16
                .Width = 112
                .Documentation = "Atributo opcional para expresar el RFC del destinatario de la mercancía exportada."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 340
                .Description = FieldName7.Curp
                .FieldName = FieldName7.Curp
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 18
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 17
                .Width = 112
                .Documentation = "Atributo opcional para expresar la CURP del destinatario de la mercancía cuando es persona física."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 360
                .Description = FieldName7.Nombre
                .FieldName = FieldName7.Nombre
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 300
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 18
                .Width = 112
                .Documentation = "Atributo opcional para expresar el nombre completo, denominación o razón social del destinatario de la mercancía exportada."
            End With
            field.Add(objField)

            '***DOMICILIO DESTINATARIO***
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 380
                .Description = FieldName10.Calle
                .FieldName = FieldName10.Calle
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 100
                .isMandatory = True
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 19
                .Width = 112
                .Documentation = "Atributo requerido sirve para precisar la calle en que está ubicado el domicilio del destinatario de la mercancía."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 400
                ' NumeroExterior and NumeroInterior both allow 55 characters in all three address
                ' blocks.
                .Description = FieldName10.NumeroExterior
                .FieldName = FieldName10.NumeroExterior
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 55
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 20
                .Width = 112
                .Documentation = "Atributo opcional sirve para expresar el número exterior en donde se ubica el domicilio del destinatario de la mercancía."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 420
                .Description = FieldName10.NumeroInterior
                .FieldName = FieldName10.NumeroInterior
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 55
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 21
                .Width = 112
                .Documentation = "Atributo opcional sirve para expresar el número interior, en caso de existir, en donde se ubica el domicilio del destinatario de la mercancía."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 440
                .Description = FieldName10.Colonia
                .FieldName = FieldName10.Colonia
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 120
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 22
                .Width = 112
                .Documentation = "Atributo opcional sirve para expresar la colonia o dato análogo en donde se ubica el domicilio del destinatario de la mercancía."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 460
                .Description = FieldName10.Localidad
                .FieldName = FieldName10.Localidad
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 120
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 23
                .Width = 112
                .Documentation = "Atributo opcional que sirve para precisar la ciudad, población, distrito u otro análogo en donde se ubica el domicilio del destinatario de la mercancía."
            End With
            field.Add(objField)

            ' Referencia allows 250 characters in each address block, more than any other address
            ' field.
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 480
                .Description = FieldName10.Referencia
                .FieldName = FieldName10.Referencia
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 250
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 24
                .Width = 112
                .Documentation = "Atributo opcional para expresar una referencia geográfica adicional que permita una más fácil o precisa ubicación del domicilio del destinatario de la mercancía, por ejemplo las coordenadas GPS."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 500
                .Description = FieldName10.Municipio
                .FieldName = FieldName10.Municipio
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 120
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 25
                .Width = 112
                .Documentation = "Atributo opcional que sirve para precisar el municipio, delegación, condado u otro análogo en donde se encuentra ubicado el destinatario de la mercancía."
            End With
            field.Add(objField)

            ' Estado is limited to 30 characters and Pais to 3, with isMandatory left False on
            ' both. Any requirement stated in their Documentation text is not applied by this
            ' flag.
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 520
                .Description = FieldName10.Estado
                .FieldName = FieldName10.Estado
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 30
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 26
                .Width = 112
                .Documentation = "Atributo requerido para señalar el estado, entidad, región, comunidad u otra figura análoga en donde se encuentra ubicado el domicilio del destinatario de la mercancía. El catálogo se publicará en el portal del SAT y será conforme con la especificación ISO 3166-2."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 540
                .Description = FieldName10.Pais
                .FieldName = FieldName10.Pais
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 3
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 27
                .Width = 112
                .Documentation = "Atributo requerido que sirve para precisar el país donde se encuentra ubicado el destinatario de la mercancía. El catálogo se publicará en el portal del SAT y será conforme con la especificación ISO 3166-1."
            End With
            field.Add(objField)

            ' CodigoPostal is text, not NUMERO, with Length 12, so leading zeros and letters are
            ' kept as typed.
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 560
                .Description = FieldName10.CodigoPostal
                .FieldName = FieldName10.CodigoPostal
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 12
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 28
                .Width = 112
                .Documentation = "Atributo requerido que sirve para asentar el código postal (PO, BOX) en donde se encuentra ubicado el domicilio del destinatario de la mercancía."
            End With
            field.Add(objField)

            ' OperacionId is hidden and read-only, and this block assigns no Length. Its value
            ' links the record to an operation rather than being entered by the user, and the same
            ' hidden field closes the other two templates.
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 580
                .Description = FieldName.OperacionId
                .Documentation = "Numero de documento de la prefactura con la cual se relaciona esta información del complemento."
                .FieldName = FieldName.OperacionId
                .FieldType = "NUMERO"
                .Hide = True
                .isMandatory = False
                .Letter = ""
                .Read_Only = True
                .SectionType = "E"c
                .TabIndex = 29
                .Width = 112
            End With
            field.Add(objField)

            ' OperacionBookId and OperacionGenericId are hidden numeric fields with DefaultValue 0
            ' and Coord_X 50. Together with the visible MotivoTraslado, they are the only fields
            ' in this template not at X 5.
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 50
                .Coord_Y = 600
                .Description = FieldName.OperacionBookId
                .Documentation = "Id del book de la prefactura a la que se relaciona este complemento."
                .FieldName = FieldName.OperacionBookId
                .FieldType = "NUMERO"
                .Hide = True
                .Length = 50
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 30
                .Width = 112
                .DefaultValue = 0
            End With
            field.Add(objField)

            ' Letter "AC" on OperacionGenericId is the only non-empty Letter in any of the three
            ' templates.
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 50
                .Coord_Y = 620
                .Description = FieldName.OperacionGenericId
                .Documentation = "Numero de documento de la prefactura que se relaciona a este complemento."
                .FieldName = FieldName.OperacionGenericId
                .FieldType = "NUMERO"
                .Hide = True
                .Length = 50
                .isMandatory = False
                .Letter = "AC"
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 31
                .Width = 112
                .DefaultValue = 0
            End With
            field.Add(objField)

            ' MotivoTraslado is visible, optional text of up to 100 characters. Its Documentation
            ' is just the field name.
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 50
                .Coord_Y = 640
                .Description = FieldName.MotivoTraslado
                .Documentation = "MotivoTraslado"
                .FieldName = FieldName.MotivoTraslado
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 100
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 32
                .Width = 112
            End With
            field.Add(objField)

            '***DOMICILIO EMISOR***
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 660
                .Description = FieldName8.Calle
                .FieldName = FieldName8.Calle
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 100
                .isMandatory = True
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 33
                .Width = 112
                .Documentation = "Atributo requerido sirve para precisar la calle en que está ubicado el domicilio del destinatario de la mercancía."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 680
                .Description = FieldName8.NumeroExterior
                .FieldName = FieldName8.NumeroExterior
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 55
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 34
                .Width = 112
                .Documentation = "Atributo opcional sirve para expresar el número exterior en donde se ubica el domicilio del destinatario de la mercancía."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 700
                .Description = FieldName8.NumeroInterior
                .FieldName = FieldName8.NumeroInterior
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 55
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 35
                .Width = 112
                .Documentation = "Atributo opcional sirve para expresar el número interior, en caso de existir, en donde se ubica el domicilio del destinatario de la mercancía."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 720
                .Description = FieldName8.Colonia
                .FieldName = FieldName8.Colonia
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 120
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 36
                .Width = 112
                .Documentation = "Atributo opcional sirve para expresar la colonia o dato análogo en donde se ubica el domicilio del destinatario de la mercancía."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 740
                .Description = FieldName8.Localidad
                .FieldName = FieldName8.Localidad
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 120
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 37
                .Width = 112
                .Documentation = "Atributo opcional que sirve para precisar la ciudad, población, distrito u otro análogo en donde se ubica el domicilio del destinatario de la mercancía."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 760
                .Description = FieldName8.Referencia
                .FieldName = FieldName8.Referencia
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 250
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 38
                .Width = 112
                .Documentation = "Atributo opcional para expresar una referencia geográfica adicional que permita una más fácil o precisa ubicación del domicilio del destinatario de la mercancía, por ejemplo las coordenadas GPS."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 780
                .Description = FieldName8.Municipio
                .FieldName = FieldName8.Municipio
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 120
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 39
                .Width = 112
                .Documentation = "Atributo opcional que sirve para precisar el municipio, delegación, condado u otro análogo en donde se encuentra ubicado el destinatario de la mercancía."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 800
                .Description = FieldName8.Estado
                .FieldName = FieldName8.Estado
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 30
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 40
                .Width = 112
                .Documentation = "Atributo requerido para señalar el estado, entidad, región, comunidad u otra figura análoga en donde se encuentra ubicado el domicilio del destinatario de la mercancía. El catálogo se publicará en el portal del SAT y será conforme con la especificación ISO 3166-2."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 820
                .Description = FieldName8.Pais
                .FieldName = FieldName8.Pais
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 3
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 41
                .Width = 112
                .Documentation = "Atributo requerido que sirve para precisar el país donde se encuentra ubicado el destinatario de la mercancía. El catálogo se publicará en el portal del SAT y será conforme con la especificación ISO 3166-1."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 840
                .Description = FieldName8.CodigoPostal
                .FieldName = FieldName8.CodigoPostal
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 12
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 42
                .Width = 112
                .Documentation = "Atributo requerido que sirve para asentar el código postal (PO, BOX) en donde se encuentra ubicado el domicilio del destinatario de la mercancía."
            End With
            field.Add(objField)

            '***DOMICILIO RECEPTOR***
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 860
                .Description = FieldName9.Calle
                .FieldName = FieldName9.Calle
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 100
                .isMandatory = True
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 43
                .Width = 112
                .Documentation = "Atributo requerido sirve para precisar la calle en que está ubicado el domicilio del destinatario de la mercancía."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 880
                .Description = FieldName9.NumeroExterior
                .FieldName = FieldName9.NumeroExterior
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 55
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 44
                .Width = 112
                .Documentation = "Atributo opcional sirve para expresar el número exterior en donde se ubica el domicilio del destinatario de la mercancía."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 900
                .Description = FieldName9.NumeroInterior
                .FieldName = FieldName9.NumeroInterior
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 55
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 45
                .Width = 112
                .Documentation = "Atributo opcional sirve para expresar el número interior, en caso de existir, en donde se ubica el domicilio del destinatario de la mercancía."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 920
                .Description = FieldName9.Colonia
                .FieldName = FieldName9.Colonia
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 120
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 46
                .Width = 112
                .Documentation = "Atributo opcional sirve para expresar la colonia o dato análogo en donde se ubica el domicilio del destinatario de la mercancía."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 940
                .Description = FieldName9.Localidad
                .FieldName = FieldName9.Localidad
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 120
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 47
                .Width = 112
                .Documentation = "Atributo opcional que sirve para precisar la ciudad, población, distrito u otro análogo en donde se ubica el domicilio del destinatario de la mercancía."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 960
                .Description = FieldName9.Referencia
                .FieldName = FieldName9.Referencia
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 250
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 48
                .Width = 112
                .Documentation = "Atributo opcional para expresar una referencia geográfica adicional que permita una más fácil o precisa ubicación del domicilio del destinatario de la mercancía, por ejemplo las coordenadas GPS."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 980
                .Description = FieldName9.Municipio
                .FieldName = FieldName9.Municipio
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 120
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 49
                .Width = 112
                .Documentation = "Atributo opcional que sirve para precisar el municipio, delegación, condado u otro análogo en donde se encuentra ubicado el destinatario de la mercancía."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 1000
                .Description = FieldName9.Estado
                .FieldName = FieldName9.Estado
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 30
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 50
                .Width = 112
                .Documentation = "Atributo requerido para señalar el estado, entidad, región, comunidad u otra figura análoga en donde se encuentra ubicado el domicilio del destinatario de la mercancía. El catálogo se publicará en el portal del SAT y será conforme con la especificación ISO 3166-2."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 1020
                .Description = FieldName9.Pais
                .FieldName = FieldName9.Pais
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 3
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 51
                .Width = 112
                .Documentation = "Atributo requerido que sirve para precisar el país donde se encuentra ubicado el destinatario de la mercancía. El catálogo se publicará en el portal del SAT y será conforme con la especificación ISO 3166-1."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 1040
                .Description = FieldName9.CodigoPostal
                .FieldName = FieldName9.CodigoPostal
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 12
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 52
                .Width = 112
                .Documentation = "Atributo requerido que sirve para asentar el código postal (PO, BOX) en donde se encuentra ubicado el domicilio del destinatario de la mercancía."
            End With
            field.Add(objField)

            '***PROPIETARIO***
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 1060
                .Description = FieldName5.PropietarioNumRegIdTrib
                .FieldName = FieldName5.PropietarioNumRegIdTrib
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 100
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 53
                .Width = 112
                .Documentation = "PropietarioNumRegIdTrib"
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 1080
                .Description = FieldName5.ResidenciaFiscal
                .FieldName = FieldName5.ResidenciaFiscal
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 100
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 54
                .Width = 112
                .Documentation = "ResidenciaFiscal"
            End With
            field.Add(objField)

            ' Returns the 54 fields in the order they were added. Both the layout and the tab
            ' order depend on that order.
            Return field
        Catch ex As Exception
            ' Only the message survives. The original exception type and inner chain are not kept,
            ' so the caller's wrapped exception shows just this message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same construction as GetBookStructure, but it uses BookName2 and the merchandise field list.
    ''' Book name, module, version and title string follow the same rules as in the first method.
    ''' </summary>
    Public Function GetBookStructure2(ByVal AssemblyName As String) As CLS_BookStructure
        Dim m_BookStructure As CLS_BookStructure = Nothing
        Dim m_Book As CLS_BookInfo
        Dim m_Template As CLS_Template

        Try

            m_Book = New CLS_BookInfo
            With m_Book
                .Description = BookName2
                .IsForModule = True
                .Name = BookName2
                .IsForModule = True
                .ModuleName = Modulo
            End With

            m_Template = New CLS_Template
            'clase plantilla
            With m_Template
                .Description = BookName2
                .Fields = GetTemplateFieldCollection2()
                .Version = _Version
            End With

            m_BookStructure = New CLS_BookStructure(AssemblyName, m_Book, "gComplemento Comercio Exterior", m_Template)

        Catch ex As exception
            ' Uses the same "GetBookStructure:" message prefix as the other two methods. The inner
            ' exception and stack trace, not the message text, show which book failed.
            Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
        End Try
        Return m_BookStructure
    End Function


    ''' <summary>
    ''' Returns seven fields, tab indexes 1 to 7 with Coord_Y again 20 times TabIndex. Only
    ''' NoIdentificacion and ValorDolares are mandatory, and the hidden OperacionId comes last.
    ''' </summary>
    Private Function GetTemplateFieldCollection2() As CLS_Template_Field_Collection
        Try
            Dim field As CLS_Template_Field_Collection = New CLS_Template_Field_Collection()
            Dim objField As CLS_Template_Fields = New CLS_Template_Fields()

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 20
                ' NoIdentificacion is mandatory text of up to 100 characters.
                .Description = FieldName2.NoIdentificacion
                .FieldName = FieldName2.NoIdentificacion
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 100
                .isMandatory = True
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 1
                .Width = 112
                .Documentation = "Atributo requerido que sirve para expresar el número de parte, la clave de identificación que asigna la empresa o el número de serie de la mercancía exportada."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 40
                ' FraccionArancelaria is limited to 10 characters and left optional.
                .Description = FieldName2.FraccionArancelaria
                .FieldName = FieldName2.FraccionArancelaria
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 10
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 2
                .Width = 112
                .Documentation = "Atributo opcional que sirve para expresar la fracción arancelaria correspondiente a la descripción de la mercancía exportada, este dato se vuelve requerido cuando se cuente con él o se esté obligado legalmente a contar con él."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 60
                ' CantidadAduana and ValorUnitarioAduana are numeric with Length 20. UnidadAduana
                ' between them is text limited to 2 characters.
                .Description = FieldName2.CantidadAduana
                .FieldName = FieldName2.CantidadAduana
                .FieldType = "NUMERO"
                .Hide = False
                .Length = 20
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 3
                .Width = 112
                .Documentation = "Atributo opcional para precisar la cantidad de bienes en la aduana conforme a la UnidadAduana cuando en el nodo Comprobante:Conceptos:Concepto se hubiera registrado información comercial."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 80
                .Description = FieldName2.UnidadAduana
                .FieldName = FieldName2.UnidadAduana
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 2
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 4
                .Width = 112
                .Documentation = "Atributo opcional para precisar la unidad de medida aplicable para la cantidad expresada en la mercancía en la aduana."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 100
                .Description = FieldName2.ValorUnitarioAduana
                .FieldName = FieldName2.ValorUnitarioAduana
                .FieldType = "NUMERO"
                .Hide = False
                .Length = 20
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 5
                .Width = 112
                .Documentation = "Atributo opcional para precisar el valor o precio unitario del bien en la aduana. Se expresa en dólares de Estados Unidos (USD)."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 120
                ' ValorDolares is the only mandatory numeric field among the merchandise fields.
                .Description = FieldName2.ValorDolares
                .FieldName = FieldName2.ValorDolares
                .FieldType = "NUMERO"
                .Hide = False
                .Length = 20
                .isMandatory = True
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 6
                .Width = 112
                .Documentation = "Atributo requerido que indica el valor total en dólares de Estados Unidos."
            End With
            field.Add(objField)

            ' The trailing OperacionId repeats the first template's pattern: hidden, read-only,
            ' numeric and with no Length assigned.
            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 140
                .Description = FieldName2.OperacionId
                .Documentation = "Numero de documento de la prefactura a la cual se relaciona este documento."
                .FieldName = FieldName2.OperacionId
                .FieldType = "NUMERO"
                .Hide = True
                .isMandatory = False
                .Letter = ""
                .Read_Only = True
                .SectionType = "E"c
                .TabIndex = 7
                .Width = 112
            End With
            field.Add(objField)

            Return field

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same construction as the other two methods, for BookName3 and the specific-description
    ''' fields. The title string passed to CLS_BookStructure is identical to the other two.
    ''' </summary>
    Public Function GetBookStructure3(ByVal AssemblyName As String) As CLS_BookStructure
        Dim m_BookStructure As CLS_BookStructure = Nothing
        Dim m_Book As CLS_BookInfo
        Dim m_Template As CLS_Template

        Try

            m_Book = New CLS_BookInfo
            With m_Book
                .Description = BookName3
                .IsForModule = True
                .Name = BookName3
                .IsForModule = True
                .ModuleName = Modulo
            End With

            m_Template = New CLS_Template
            'clase plantilla
            With m_Template
                .Description = BookName3
                .Fields = GetTemplateFieldCollection3()
                .Version = _Version
            End With

            m_BookStructure = New CLS_BookStructure(AssemblyName, m_Book, "gComplemento Comercio Exterior", m_Template)

        Catch ex As exception
            Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
        End Try
        Return m_BookStructure
    End Function

    ''' <summary>
    ''' Returns five fields, tab indexes 1 to 5 at Y 20 to 100. Marca is the only mandatory field,
    ''' and the list ends with the hidden, read-only OperacionId.
    ''' </summary>
    Private Function GetTemplateFieldCollection3() As CLS_Template_Field_Collection
        Try
            Dim field As CLS_Template_Field_Collection = New CLS_Template_Field_Collection()
            Dim objField As CLS_Template_Fields = New CLS_Template_Fields()

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 20
                ' Marca allows 35 characters. Modelo, SubModelo and NumeroSerie below allow 80, 50
                ' and 40.
                .Description = FieldName3.Marca
                .FieldName = FieldName3.Marca
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 35
                .isMandatory = True
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 1
                .Width = 112
                .Documentation = "Atributo requerido que indica la marca de la mercancía."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 40
                .Description = FieldName3.Modelo
                .FieldName = FieldName3.Modelo
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 80
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 2
                .Width = 112
                .Documentation = "Atributo opcional que indica el modelo de la mercancía."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 60
                .Description = FieldName3.SubModelo
                .FieldName = FieldName3.SubModelo
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 50
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 3
                .Width = 112
                .Documentation = "Atributo opcional que indica el submodelo de la mercancía."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 80
                .Description = FieldName3.NumeroSerie
                .FieldName = FieldName3.NumeroSerie
                .FieldType = "TEXTO"
                .Hide = False
                .Length = 40
                .isMandatory = False
                .Letter = ""
                .Read_Only = False
                .SectionType = "E"c
                .TabIndex = 4
                .Width = 112
                .Documentation = "Atributo opcional que indica el número de serie de la mercancía."
            End With
            field.Add(objField)

            objField = New CLS_Template_Fields()
            With objField
                .Coord_X = 5
                .Coord_Y = 100
                .Description = FieldName3.OperacionId
                .Documentation = "Numero de documento de la prefactura a la cual se relaciona este documento."
                .FieldName = FieldName3.OperacionId
                .FieldType = "NUMERO"
                .Hide = True
                .isMandatory = False
                .Letter = ""
                .Read_Only = True
                .SectionType = "E"c
                .TabIndex = 5
                .Width = 112
            End With
            field.Add(objField)

            Return field

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts through the DAO with no Try block, so any DAO exception reaches the caller. Only the
    ''' entity object is handed to the DAO.
    ''' </summary>
    Public Function Save_ComercioExterior(ByVal ComercioExterior As CLS_ComercioExteriorInfo, ByVal IdMaestra As Integer) As Integer
        Dim regreso As Integer = 0

        regreso = _ComercioExteriorDAO.Insert_ComercioExterior(ComercioExterior)

        ' Writes the returned id onto the caller's object, so the same instance can be used right
        ' away as the parent when saving its merchandise rows. If the DAO returns 0, that 0 is
        ' stored too.
        ComercioExterior.Id = regreso

        Return regreso
    End Function

    ''' <summary>
    ''' Same pattern as Save_ComercioExterior: insert through the DAO, copy the returned id onto the
    ''' entity and return it.
    ''' </summary>
    Public Function Save_Mercancia(ByVal Mercancia As CLS_Mercancia, ByVal IdComercioExterior As Integer) As Integer
        Dim regreso As Integer = 0

        regreso = _ComercioExteriorDAO.Insert_Mercancia(Mercancia)

        Mercancia.Id = regreso

        Return regreso
    End Function

    ''' <summary>
    ''' Same pattern again. The returned id is stored on the passed entity, and any DAO exception
    ''' reaches the caller.
    ''' </summary>
    Public Function Save_DescripcionEspecifica(ByVal DescripcionEspecifica As CLS_DescripcionEspecifica, ByVal IdMercancia As Integer) As Integer
        Dim regreso As Integer = 0

        regreso = _ComercioExteriorDAO.Insert_DescripcionEspecifica(DescripcionEspecifica)

        DescripcionEspecifica.Id = regreso

        Return regreso
    End Function

    ''' <summary>
    ''' Deletes every row whose OperacionId equals Id from the table chosen by Opcion and returns
    ''' the affected row count. The result is 0 for an unrecognised option, when no rows match, or
    ''' when anything inside the Try throws, so callers cannot tell these cases apart.
    ''' </summary>
    Public Function DeleteComercioExterior(ByVal Opcion As String, ByVal Id As Integer) As Integer
        Dim regreso As Integer = 0
        Try

            Dim MasterDAOTest = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            ' Reads the pass-through ConnectionString, so the DAO must already hold a connection
            ' string when this method is called.
            MasterDAOTest.ConnectionString = ConnectionString

            Dim TableName As String = String.Empty

            ' Only the three exact strings "ComercioExterior", "Mercancia" and
            ' "DescripcionEspecifica" pick a table, from the DAO's GetHeaderTableName,
            ' GetHeaderTableName2 and GetHeaderTableName3. Any other value leaves TableName empty.
            Select Case Opcion
                Case "ComercioExterior" : TableName = _ComercioExteriorDAO.GetHeaderTableName()
                Case "Mercancia" : TableName = _ComercioExteriorDAO.GetHeaderTableName2()
                Case "DescripcionEspecifica" : TableName = _ComercioExteriorDAO.GetHeaderTableName3()
            End Select

            ' With no table chosen, no SQL is sent and regreso stays 0.
            If Not String.IsNullOrEmpty(TableName) Then
                ' The batch deletes by OperacionId and then selects @@ROWCOUNT, so ExecuteScalar
                ' returns the number of deleted rows. For example, Opcion "Mercancia" with Id 42
                ' runs "DELETE FROM <second table> WHERE OperacionId = 42; SELECT @@ROWCOUNT", and
                ' if three rows matched the result is 3.
                regreso = PROCNASA.DataAccess.SqlHelper.ExecuteScalar(String.Format("DELETE FROM {0} WHERE OperacionId = {1}; SELECT @@ROWCOUNT", TableName, Id), ConnectionString)
            End If
        Catch ex As Exception

        End Try

        ' IIf maps any value that is not positive to 0. A count of 3 is returned as 3, while 0
        ' stays 0.
        Return IIf(regreso > 0, regreso, 0)
    End Function

    ''' <summary>
    ''' Only forwards to the DAO's VerifyFraccionArancelaria. It takes no arguments, returns nothing
    ''' and lets any exception from the DAO reach the caller.
    ''' </summary>
    Public Sub VerifyFieldsComercioExterior()
        _ComercioExteriorDAO.VerifyFraccionArancelaria()
    End Sub

End Class
End Namespace
