' Business layer for SAT viewer records, passing data calls to a single CLS_VisoresSATDataDAL and
' describing the matching eBook book and capture template. The DAL object is created in the
' constructor and used by every data method. The ConnectionString property reads and writes that
' same object, so one setting applies to all later calls. Each data method rewraps any failure as
' a new exception whose message starts with the class and method name. Save and FindAndSave decide
' between insert and update. GetBookStructure builds the book definition and pulls its nine header
' fields from GetTemplateFieldCollection.
Option Explicit On
Option Strict On

Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBudget.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer


Namespace BusinessLayer

    ''' <summary>
    ''' Logica para el manejo de  de VisoresSATData de eBook
    ''' </summary>
    Public Class CLS_VisoresSATDataBAL

#Region " Declaraciones "
        ''' <summary>
        ''' Used three times in GetBookStructure: as the book's Name, its HeaderTableName and the
        ''' template's Description, so renaming it changes all three together.
        ''' </summary>
        Public Const BookName As String = "VisoresSATData_ENC"
        ''' <summary>
        ''' Becomes the book's DetailTableName; no field built by GetTemplateFieldCollection targets
        ''' the detail section.
        ''' </summary>
        Public Const BookNameDet As String = "VisoresSATData_DET"
        Public Const BookDescription As String = "Book para almacenar los datos relevantes de los visores del SAT"
        ''' <summary>
        ''' Copied into the template's Version each time GetBookStructure runs.
        ''' </summary>
        Public Const TemplateVersion As String = "1.0.0.1"
#End Region

#Region " Declaraciones "

        ''' <summary>
        ''' Protected, so derived classes use this same instance; every data method and the
        ''' ConnectionString property go through it.
        ''' </summary>
        Protected VisoresSATDataDAL As CLS_VisoresSATDataDAL

#End Region

#Region " Propiedades "

        ''' <summary>
        ''' Propiedad que permite obtener o establecerla cadena de conexion
        ''' </summary>
        Public Property ConnectionString() As String
            Get
                ' There is no backing field here; the value lives on the DAL object, so the getter
                ' and setter read and write that object directly.
                Return Me.VisoresSATDataDAL.ConnectionString
            End Get
            Set(ByVal value As String)
                Me.VisoresSATDataDAL.ConnectionString = value
            End Set
        End Property

#End Region

#Region "Constructores"

        ''' <summary>
        ''' Constructor
        ''' </summary>
        Public Sub New()
            ' Created before any member can run, so the property and the data methods can
            ' dereference it without a null check.
            Me.VisoresSATDataDAL = New CLS_VisoresSATDataDAL
        End Sub

#End Region

#Region "Metodos Generador"

        ''' <summary>
        ''' Método que regresa un datatable con todos los registro de la tabla de VisoresSATData
        ''' </summary>
        ''' <returns>Datatable con VisoresSATData </returns>
        Public Function GetSimpleDatatable() As DataTable
            Try
                Return Me.VisoresSATDataDAL.GetSimpleDatatable
            Catch ex As Exception
                ' Only the message text carries over, as "TypeName.MethodName: message" plus a
                ' newline; the caught exception's type and stack trace are not attached.
                ' GetType.Name gives the runtime type, so a derived class shows its own name. For
                ' example, a DAL failure with message "timeout" becomes
                ' "CLS_VisoresSATDataBAL.GetSimpleDatatable: timeout".
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Método que regresa una lista genérica con todos los registro de la tabla de VisoresSATData
        ''' </summary>
        ''' <returns>Lista genérica con VisoresSATData </returns>
        Public Function GetEntityObjects() As List(Of CLS_VisoresSATDataInfo)
            Try
                Return Me.VisoresSATDataDAL.GetEntityObjects
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Metodo FindBy que regresa una lista genérica de los registros de la tabla de  VisoresSATData
        ''' </summary>
        ''' <param name="ObjInfo">ObjInfo para la búsqueda</param>
        ''' <returns>Lista genérica de VisoresSATData</returns>
        Public Function FindBy(ByVal ObjInfo As CLS_VisoresSATDataInfo) As List(Of CLS_VisoresSATDataInfo)
            Try
                Return Me.VisoresSATDataDAL.FindBy(ObjInfo)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Método que permite guardar o actualzr  un registro de la tabla de  VisoresSATData
        ''' </summary>
        ''' <param name="ObjInfo">Entidad de CLS_VisoresSATDataInfo con valores a guardar</param>
        ''' <returns>Identificador </returns>
        Public Function Save(ObjInfo As CLS_VisoresSATDataInfo) As Integer
            Try
                ' The check sits inside the Try, so callers receive it wrapped as
                ' "CLS_VisoresSATDataBAL.Save: Sin datos en la entidad".
                If ObjInfo Is Nothing Then Throw New Exception("Sin datos en la entidad")

                Dim _Id As Integer
                ' An Id of 0 marks a new record, and any other value, negative included, goes to
                ' Update. Insert's return value becomes the result, while on update the DAL's
                ' return is ignored and the caller's own Id is returned. For example, Id 0 returns
                ' whatever Insert yields, and Id 42 updates and returns 42.
                If ObjInfo.Id = 0 Then
                    _Id = Me.VisoresSATDataDAL.Insert(ObjInfo)
                Else
                    Me.VisoresSATDataDAL.Update(ObjInfo)
                    _Id = ObjInfo.Id
                End If

                Return _Id
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Método que permite eliminar un Registro por llave primaria
        ''' </summary>
        ''' <param name="Id">Id del VisoresSATData</param>
        ''' <returns>Cantidad de regístros afectados</returns>
        Public Function Delete(ByVal Id As Integer) As Integer
            Try
                ' The affected-row count is passed back unchanged; this layer adds no check on it,
                ' so zero rows is returned as 0 rather than raised.
                Return Me.VisoresSATDataDAL.Delete(Id)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Método que permite eliminar Registro por Año (Ejercicio)
        ''' </summary>
        ''' <param name="Year">Año(Ejercicio) a borrar</param>
        ''' <returns>Cantidad de regístros afectados</returns>
        Public Function DeleteByYear(ByVal Year As Integer) As Integer
            Try
                ' Passes the year straight through with no range check on Year.
                Return Me.VisoresSATDataDAL.DeleteByYear(Year)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Método que elimina todos los regístros
        ''' </summary>
        ''' <returns>Cantidad de regístros afectados</returns>
        Public Function DeleteAll() As Integer
            Try
                Return Me.VisoresSATDataDAL.DeleteAll
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Método que permite destruir un Registro por llave primaria
        ''' </summary>
        ''' <param name="Id">Id del VisoresSATData</param>
        ''' <returns>Cantidad de regístros afectados</returns>
        Public Function Destroy(ByVal Id As Integer) As Integer
            Try
                ' Calls a separate DAL operation from Delete; both return the DAL's affected-row
                ' count unchanged.
                Return Me.VisoresSATDataDAL.Destroy(Id)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Método que permite destruir Registro por Año (Ejercicio)
        ''' </summary>
        ''' <param name="Year">Año(Ejercicio) a borrar</param>
        ''' <returns>Cantidad de regístros afectados</returns>
        Public Function DestroyByYear(ByVal Year As Integer) As Integer
            Try
                Return Me.VisoresSATDataDAL.DestroyByYear(Year)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Método que destruye todos los regístros
        ''' </summary>
        ''' <returns>Cantidad de regístros afectados</returns>
        Public Function DestroyAll() As Integer
            Try
                Return Me.VisoresSATDataDAL.DestroyAll
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Busca y asigna valores o guarda un registro de VisoresSATData si no se encuentra
        ''' </summary>
        ''' <param name="FindObjInfo">Entidad de busqueda de VisoresSATData</param>
        ''' <param name="ValuesObjInfo">Entidad con valores actulizar</param>
        ''' <returns>Identificador </returns>
        Public Function FindAndSave(ByVal FindObjInfo As CLS_VisoresSATDataInfo, ByVal ValuesObjInfo As CLS_VisoresSATDataInfo) As Integer
            Try
                ' Both arguments are checked before any lookup, so a missing ValuesObjInfo fails
                ' without touching the data store.
                If FindObjInfo Is Nothing Then Throw New Exception("Sin datos de busqueda en CLS_VisoresSATDataInfo")
                If ValuesObjInfo Is Nothing Then Throw New Exception("Sin datos valores a actualizar en CLS_VisoresSATDataInfo")

                Dim _Id As Integer = 0

                ' Goes through Me.FindBy rather than the DAL, so a lookup failure is wrapped
                ' twice, e.g. "CLS_VisoresSATDataBAL.FindAndSave: CLS_VisoresSATDataBAL.FindBy:
                ' message".
                Dim _ListVisoresSATDataInfo As List(Of CLS_VisoresSATDataInfo) = Me.FindBy(FindObjInfo)
                ' When several records match, only the one with the highest Id is used and the
                ' rest are left untouched. An empty list yields Nothing, which leads to the insert
                ' branch.
                Dim _VisoresSATDataInfo As CLS_VisoresSATDataInfo = _ListVisoresSATDataInfo.OrderByDescending(Function(i) i.Id).FirstOrDefault
                If _VisoresSATDataInfo Is Nothing Then
                    ' Insert branch: the seven key fields are copied from the search entity over
                    ' whatever the caller put in ValuesObjInfo; its other fields keep the caller's
                    ' values. ValuesObjInfo.Id is not reset here, so Insert receives whatever Id
                    ' the caller left on it.
                    ValuesObjInfo.FacturaDireccion = FindObjInfo.FacturaDireccion
                    ValuesObjInfo.CFDITipo = FindObjInfo.CFDITipo
                    ValuesObjInfo.Regimen = FindObjInfo.Regimen
                    ValuesObjInfo.MetodoDePago = FindObjInfo.MetodoDePago
                    ValuesObjInfo.ConLeyendaFiscalPODEBI = FindObjInfo.ConLeyendaFiscalPODEBI
                    ValuesObjInfo.Ejercicio = FindObjInfo.Ejercicio
                    ValuesObjInfo.VisorTipo = FindObjInfo.VisorTipo
                    ' The result is the value Insert returns.
                    _Id = Me.VisoresSATDataDAL.Insert(ValuesObjInfo)
                Else
                    ' Update branch: the Id and the seven key fields come from the stored record,
                    ' not from FindObjInfo, so the stored key values stay as they are and only the
                    ' remaining fields take values from ValuesObjInfo. In both branches the
                    ' caller's ValuesObjInfo object is modified and keeps these values after the
                    ' call.
                    ValuesObjInfo.Id = _VisoresSATDataInfo.Id
                    ValuesObjInfo.FacturaDireccion = _VisoresSATDataInfo.FacturaDireccion
                    ValuesObjInfo.CFDITipo = _VisoresSATDataInfo.CFDITipo
                    ValuesObjInfo.Regimen = _VisoresSATDataInfo.Regimen
                    ValuesObjInfo.MetodoDePago = _VisoresSATDataInfo.MetodoDePago
                    ValuesObjInfo.ConLeyendaFiscalPODEBI = _VisoresSATDataInfo.ConLeyendaFiscalPODEBI
                    ValuesObjInfo.Ejercicio = _VisoresSATDataInfo.Ejercicio
                    ValuesObjInfo.VisorTipo = _VisoresSATDataInfo.VisorTipo
                    Me.VisoresSATDataDAL.Update(ValuesObjInfo)
                    ' Returns the matched record's Id, not any value produced by Update.
                    _Id = _VisoresSATDataInfo.Id
                End If

                Return _Id
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Obtiene el catalogo de regimenes Aplicables para ser aplicados en los visores.
        ''' </summary>
        ''' <returns>DataTable</returns>
        Public Function GetRegimenesAplicables() As DataTable
            Try
                ' The catalogue comes straight from the DAL; this layer only rewraps its errors.
                Return Me.VisoresSATDataDAL.GetRegimenesAplicables
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

#End Region

#Region "eBook"

        ''' <summary>
        ''' Regresa la estructura del libro
        ''' </summary>
        ''' <returns>CLS_BookStructure</returns>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            ' ActualFolio starts at 1, and the header table shares its name with the book itself.
            Dim _Book As New CLS_BookInfo
            With _Book
                .ActualFolio = 1
                .Description = BookDescription
                .HeaderTableName = BookName
                .DetailTableName = BookNameDet
                .IsForModule = True
                .Name = BookName
                .Status = CLS_BookInfo.eStatus.Enabled
            End With

            Dim _Template As New CLS_Template
            With _Template
                .Description = BookName
                ' Each call builds a new field collection, so every returned structure owns its
                ' own fields.
                .Fields = Me.GetTemplateFieldCollection
                .TemplateType = CLS_TemplateInfo.eType.Captura
                .Version = TemplateVersion
            End With

            ' AssemblyName is passed through untouched; BookDescription is supplied both inside
            ' _Book and again as a separate argument.
            Return New CLS_BookStructure(AssemblyName, _Book, BookDescription, _Template)
        End Function

        ''' <summary>
        ''' Regresa la colección de campos de la plantilla del libro
        ''' </summary>
        ''' <returns>CLS_Template_Field_Collection</returns>
        Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection

            ' One width, 150, is shared by all nine fields.
            Dim _TamanioMonto As Integer = 150

            Dim _Template_Field_Collection As New CLS_Template_Field_Collection
            Dim _Template_Fields As CLS_Template_Fields

            ' Every field follows the same layout: BaseField and TabIndex are equal and run 1 to
            ' 9, Coord_X stays 5, and Coord_Y is 5 + 25 × (n − 1), giving 5 for field 1 and 205
            ' for field 9. A tenth field would follow with BaseField 10 and Coord_Y 230. All
            ' fields use section "E".
            _Template_Fields = New CLS_Template_Fields
            With _Template_Fields
                .BaseField = 1
                .TabIndex = 1
                .Coord_X = 5
                .Coord_Y = 5
                .Description = "Ejercicio Fiscal"
                ' EJERCICIO is the only NUMERO field and the only one given a DisplayFormat;
                ' Length is set only on the TEXTO fields.
                .FieldName = "EJERCICIO"
                .FieldType = "NUMERO"
                .isMandatory = True
                .SectionType = "E"c
                ' No field is unique at template level. FindAndSave is what makes a repeat save
                ' update the newest matching record instead of inserting another.
                .Unique = False
                .Width = _TamanioMonto
                .DisplayFormat = "n0"
                .Documentation = "Año (Ejercicio Fiscal)"
            End With
            _Template_Field_Collection.Add(_Template_Fields)

            _Template_Fields = New CLS_Template_Fields
            With _Template_Fields
                .BaseField = 2
                .TabIndex = 2
                .Coord_X = 5
                .Coord_Y = 30
                .Description = "Consulta de Factura"
                ' This field and the next six correspond to the seven properties FindAndSave
                ' copies (FacturaDireccion through VisorTipo), though the template lists
                ' VISOR_TIPO after CON_LEYENDA_FISCAL_PODEBI and Ejercicio comes first.
                .FieldName = "FACTURA_DIRECCION"
                .FieldType = "TEXTO"
                .isMandatory = True
                .Length = 30
                .SectionType = "E"c
                .Unique = False
                .Width = _TamanioMonto
                .Documentation = "Direccion: Emitidas | Recibidas"
            End With
            _Template_Field_Collection.Add(_Template_Fields)

            _Template_Fields = New CLS_Template_Fields
            With _Template_Fields
                .BaseField = 3
                .TabIndex = 3
                .Coord_X = 5
                .Coord_Y = 55
                .Description = "Tipo de Comprobante"
                .FieldName = "CFDI_TIPO"
                .FieldType = "TEXTO"
                .isMandatory = True
                .Length = 30
                .SectionType = "E"c
                .Unique = False
                .Width = _TamanioMonto
                .Documentation = "Tipo de CFDI: Ingreso | Egreso | Pago"
            End With
            _Template_Field_Collection.Add(_Template_Fields)

            _Template_Fields = New CLS_Template_Fields
            With _Template_Fields
                .BaseField = 4
                .TabIndex = 4
                .Coord_X = 5
                .Coord_Y = 80
                .Description = "Regimen"
                .FieldName = "REGIMEN"
                .FieldType = "TEXTO"
                .isMandatory = True
                ' REGIMEN, METODO_DE_PAGO and VISOR_TIPO allow 100 characters, while the other
                ' text fields allow 30.
                .Length = 100
                .SectionType = "E"c
                .Unique = False
                .Width = _TamanioMonto
                .Documentation = "Regimen Fiscal: Todos | Sin regimen CFDI v 3.3 | General de Ley Personas Morales"
            End With
            _Template_Field_Collection.Add(_Template_Fields)

            _Template_Fields = New CLS_Template_Fields
            With _Template_Fields
                .BaseField = 5
                .TabIndex = 5
                .Coord_X = 5
                .Coord_Y = 105
                .Description = "Método de Pago"
                .FieldName = "METODO_DE_PAGO"
                .FieldType = "TEXTO"
                ' This key field is optional even though FindAndSave copies it, and its documented
                ' values include an empty string.
                .isMandatory = False
                .Length = 100
                .SectionType = "E"c
                .Unique = False
                .Width = _TamanioMonto
                .Documentation = "Método de Pago: Pago en parcialidades (PPD) | Pago en una sola exhibición (PUE) | Sin método de pago ('')"
            End With
            _Template_Field_Collection.Add(_Template_Fields)

            _Template_Fields = New CLS_Template_Fields
            With _Template_Fields
                .BaseField = 6
                .TabIndex = 6
                .Coord_X = 5
                .Coord_Y = 130
                .Description = "Con Leyenda Fiscal PODEBI"
                .FieldName = "CON_LEYENDA_FISCAL_PODEBI"
                .FieldType = "TEXTO"
                ' Optional, like METODO_DE_PAGO; its documented values also include an empty
                ' string.
                .isMandatory = False
                .Length = 30
                .SectionType = "E"c
                .Unique = False
                .Width = _TamanioMonto
                .Documentation = "Con leyenda fiscal: Si | No | ''"
            End With
            _Template_Field_Collection.Add(_Template_Fields)

            _Template_Fields = New CLS_Template_Fields
            With _Template_Fields
                .BaseField = 7
                .TabIndex = 7
                .Coord_X = 5
                .Coord_Y = 155
                .Description = "Tipo de Visor"
                .FieldName = "VISOR_TIPO"
                .FieldType = "TEXTO"
                ' Mandatory, like the year, invoice direction, CFDI type and regime fields. Five
                ' of the nine fields are required.
                .isMandatory = True
                .Length = 100
                .SectionType = "E"c
                .Unique = False
                .Width = _TamanioMonto
                .Documentation = "Tipo de visor RegSimplificadoConfianzaER, RegGeneralI..."
            End With
            _Template_Field_Collection.Add(_Template_Fields)

            _Template_Fields = New CLS_Template_Fields
            With _Template_Fields
                .BaseField = 8
                .TabIndex = 8
                .Coord_X = 5
                .Coord_Y = 180
                .Description = "Fecha de Corte"
                ' Neither date field is among the seven key fields FindAndSave overwrites, so on
                ' an update those values come from the caller's ValuesObjInfo. Both FECHA fields
                ' leave Length unset.
                .FieldName = "FECHA_CORTE"
                .FieldType = "FECHA"
                .isMandatory = False
                .SectionType = "E"c
                .Unique = False
                .Width = _TamanioMonto
                .Documentation = "Fecha de corte del visor"
            End With
            _Template_Field_Collection.Add(_Template_Fields)

            _Template_Fields = New CLS_Template_Fields
            With _Template_Fields
                .BaseField = 9
                .TabIndex = 9
                .Coord_X = 5
                .Coord_Y = 205
                .Description = "Fecha de Generación"
                .FieldName = "FECHA_GENERACION"
                .FieldType = "FECHA"
                .isMandatory = False
                .SectionType = "E"c
                .Unique = False
                .Width = _TamanioMonto
                .Documentation = "Fecha de generación del visor"
            End With
            _Template_Field_Collection.Add(_Template_Fields)

            ' The collection holds the nine fields in the order added, with BaseField running from
            ' 1 to 9.
            Return _Template_Field_Collection

        End Function

#End Region

    End Class

End Namespace
