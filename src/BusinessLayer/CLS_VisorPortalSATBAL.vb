' Business layer for CLS_VisorPortalSATInfo records. Each data operation is forwarded to one
' CLS_VisorPortalSATDAL instance created in the constructor, and that instance is the only state
' the methods share; the class's ConnectionString property reads and writes it. Save picks insert
' or update from the entity's Id. The three last-update methods rethrow any data-layer error with
' this class and method name in the message. The book section does not touch the data layer: it
' builds the book header, a versioned template and the fields from GetTemplateFieldCollection,
' laid out in three columns with letter-based total formulas.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports System.Reflection

Namespace BusinessLayer
    ''' <summary>
    ''' Clase de Negocios del Visor de ingresos del portal SAT
    ''' </summary>
    Public Class CLS_VisorPortalSATBAL

#Region "Constantes"
        ''' <summary>
        ''' Used as the book's Name, as its HeaderTableName and as the template Description in
        ''' GetBookStructure, so changing it changes all three together.
        ''' </summary>
        Public Const BookName As String = "VisorIngresoPortalSAT"
        ''' <summary>
        ''' Stamped on the template built by GetBookStructure as its Version.
        ''' </summary>
        Private Const TemplateVersion As String = "1.0.0.1"
#End Region

#Region "Propiedades"
        ''' <summary>
        ''' The single data-access instance, created in the constructor. Every public method except
        ''' the book builders delegates to it, and ConnectionString reads and writes its property
        ''' directly.
        ''' </summary>
        Protected VisorSATDAL As CLS_VisorPortalSATDAL
        ''' <summary>
        ''' Pass-through to the data layer's connection string. It holds no value of its own, so it
        ''' always shows whatever the DAL instance currently has.
        ''' </summary>
        Public Property ConnectionString As String
            Get
                Return VisorSATDAL.ConnectionString
            End Get
            Set(ByVal Value As String)
                VisorSATDAL.ConnectionString = Value
            End Set
        End Property

#End Region
#Region "Métodos"
        ''' <summary>
        ''' Constructor de la entidad
        ''' </summary>
        Public Sub New()
            ' Creating the DAL here lets ConnectionString and all delegating methods work right
            ' after construction.
            VisorSATDAL = New CLS_VisorPortalSATDAL
        End Sub
        ''' <summary>
        ''' Almacena o actualiza un objeto en la base de datos
        ''' </summary>
        ''' <param name="DataInfo">Objeto a guardar</param>
        Public Function Save(ByVal DataInfo As CLS_VisorPortalSATInfo) As Integer
            Try
                ' The null check is inside the Try, so the caller receives it through the catch
                ' below as an exception whose message starts with 'Error en Save:'.
                If DataInfo Is Nothing Then Throw New Exception("Sin datos en el objeto")

                ' Id 0 marks a new record. The id returned by Insert is written back into the
                ' caller's object, so saving that same object again takes the update path.
                If DataInfo.Id = 0 Then
                    DataInfo.Id = VisorSATDAL.Insert(DataInfo)
                    Return DataInfo.Id
                Else
                    ' Update's result is treated as an affected-row count. For Id 12, a result of
                    ' 1 returns 12 and a result of 0 returns 0, so callers can test the return
                    ' value for success.
                    Return CInt(IIf(VisorSATDAL.Update(DataInfo) > 0, DataInfo.Id, 0))
                End If

            Catch ex As Exception
                ' TargetSite names the method that actually threw, which can be a data-layer
                ' method rather than Save. The new exception's message reads 'Error en <method>:
                ' <text>'.
                Throw New Exception(String.Format("Error en {0}: {1}", ex.TargetSite.Name, ex.Message))
            End Try
        End Function
        ''' <summary>
        ''' Obtiene la tabla de ayuda del visor
        ''' </summary>
        Public Function GetSimpleHelpTable() As DataTable
            ' Forwarded without a Try block, so any data-layer exception reaches the caller
            ' unchanged; the same holds for the lookup, search and delete methods below.
            Return VisorSATDAL.GetSimpleHelpTable
        End Function
        ''' <summary>
        ''' Toma un DataRow y regresa la entidad con sus datos
        ''' </summary>
        ''' <param name="Row">DataRow con los datos de la entidad</param>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_VisorPortalSATInfo
            ' All mapping from the row's columns to the entity happens in the DAL.
            Return VisorSATDAL.GetEntityObject(Row)
        End Function
        ''' <summary>
        ''' Obtenemos una entidad clave utilizando el Id 
        ''' </summary>
        ''' <param name="Id">Clave de la entidad a traer</param>
        ''' <returns>Entidad cargada con los datos de la entidad</returns>
        Public Function GetEntityObject(ByVal Id As Integer) As CLS_VisorPortalSATInfo
            ' Overload that loads by key instead of from an existing row.
            Return VisorSATDAL.GetEntityObject(Id)
        End Function
        ''' <summary>
        ''' Funcion de Busqueda
        ''' </summary>
        ''' <param name="DataInfo">Objeto con los parametros para traer el listado de la clase </param>
        Public Function FindBy(ByVal DataInfo As CLS_VisorPortalSATInfo) As List(Of CLS_VisorPortalSATInfo)
            Return VisorSATDAL.FindBy(DataInfo)
        End Function
        ''' <summary>
        ''' Permite borrar un registro del sistema
        ''' </summary>
        ''' <param name="Id">Clave del registro a borrar</param>
        Public Function Delete(ByVal Id As Integer) As Boolean
            Return VisorSATDAL.Delete(Id)
        End Function
#End Region
#Region "FuncionesControl"
        ''' <summary>
        ''' Each of the three control methods forwards to the DAL and, on failure, rethrows with a
        ''' 'TypeName.MethodName: message' prefix and a trailing newline. Me.GetType() gives the
        ''' runtime type, so a derived class's name would appear instead.
        ''' </summary>
        Public Function CreateVarEnvLastUpdate() As Integer
            Try
                Return VisorSATDAL.CreateVarEnvLastUpdate()
            Catch ex As Exception
                ' GetCurrentMethod is evaluated in this catch, so the prefix names this method
                ' even when the DAL failed deeper down, e.g.
                ' 'CLS_VisorPortalSATBAL.CreateVarEnvLastUpdate: <DAL message>'.
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType().Name, MethodBase.GetCurrentMethod().Name, ex.Message, Environment.NewLine))
            End Try
        End Function
        Public Function GetVarEnvLastUpdate() As Date
            Try
                Return VisorSATDAL.GetVarEnvLastUpdate()
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType().Name, MethodBase.GetCurrentMethod().Name, ex.Message, Environment.NewLine))
            End Try
        End Function
        ''' <summary>
        ''' The integer from the DAL is returned unchanged.
        ''' </summary>
        Public Function SetVarEnvLastUpdate(ByVal LastUpdate As Date) As Integer
            Try
                Return VisorSATDAL.SetVarEnvLastUpdate(LastUpdate)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType().Name, MethodBase.GetCurrentMethod().Name, ex.Message, Environment.NewLine))
            End Try
        End Function
#End Region
#Region "Book"
        ''' <summary>
        ''' Builds the book definition in memory only. AssemblyName goes straight into
        ''' CLS_BookStructure, and nothing is read from or written to the DAL.
        ''' </summary>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            ' Creando el libro de eBOOK
            Dim BookDescription As String = "Book para almacenar los ingresos del portal Visor SAT"
            Dim NewBookInfo As New CLS_BookInfo
            ' The new book's folio counter starts at 1.
            NewBookInfo.ActualFolio = 1
            NewBookInfo.Description = BookDescription
            ' The header table name and the book name are the same constant, which ties the book's
            ' header table to BookName.
            NewBookInfo.HeaderTableName = BookName
            NewBookInfo.IsForModule = True
            NewBookInfo.Name = BookName
            NewBookInfo.Status = CLS_BookInfo.eStatus.Active

            ' Creando la plantilla
            Dim NewBookTemplate As New CLS_Template
            NewBookTemplate.Description = BookName
            ' The field list is rebuilt on every call, so each structure gets its own collection.
            NewBookTemplate.Fields = GetTemplateFieldCollection()
            NewBookTemplate.TemplateType = CLS_TemplateInfo.eType.GeneralTemplate
            NewBookTemplate.Version = TemplateVersion

            ' BookDescription goes both into the book info and into this constructor as a separate
            ' argument.
            Return New CLS_BookStructure(AssemblyName, NewBookInfo, BookDescription, NewBookTemplate)
        End Function

        ''' <summary>
        ''' Returns 15 fields, each mandatory, non-unique and in section 'E'. They sit in three
        ''' columns at X = 5, 350 and 695 (345 apart), with Y starting at 5 and rising by 21 down
        ''' each column (5, 26, 47, ...). BaseField and TabIndex follow the same even sequence from
        ''' 2 to 30, so tab order goes down the first column, then the second, then the third.
        ''' </summary>
        Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            ' Assigning to the function name sets the return value. Fields are added to this
            ' collection, and it is returned when the function ends.
            GetTemplateFieldCollection = New CLS_Template_Field_Collection
            Dim NewField As New CLS_Template_Fields

            ' A new instance before each With block means each Add receives a distinct object
            ' rather than one object reconfigured.
            NewField = New CLS_Template_Fields()
            With NewField
                .BaseField = 2
                .Coord_X = 5
                .Coord_Y = 5
                .Description = "Ejercicio (Año)"
                .FieldName = "EJERCICIO"
                .FieldType = "NUMERO"
                .isMandatory = True
                ' Only EJERCICIO (4) and PERIODO (15) set a Length; the fields below leave it at
                ' its default.
                .Length = 4
                .SectionType = "E"c
                .TabIndex = 2
                .Unique = False
            End With
            GetTemplateFieldCollection.Add(NewField)

            NewField = New CLS_Template_Fields()
            With NewField
                .BaseField = 4
                .Coord_X = 5
                .Coord_Y = 26
                .Description = "Periodo (Mes)"
                .FieldName = "PERIODO"
                ' PERIODO is the only TEXTO field; all the others are NUMERO.
                .FieldType = "TEXTO"
                .isMandatory = True
                .Length = 15
                .SectionType = "E"c
                .TabIndex = 4
                .Unique = False
            End With
            GetTemplateFieldCollection.Add(NewField)

            NewField = New CLS_Template_Fields()
            With NewField
                .BaseField = 6
                .Coord_X = 5
                .Coord_Y = 47
                .Description = "Vigentes"
                .FieldName = "VIGENTES"
                .FieldType = "NUMERO"
                .isMandatory = True
                ' Letter tags a field so formula fields can refer to it. A and B feed TOTAL, C to
                ' E feed RET_TOTAL, and F and G feed TRAS_TOTAL.
                .Letter = "A"
                .SectionType = "E"c
                .TabIndex = 6
                .Unique = False
            End With
            GetTemplateFieldCollection.Add(NewField)

            NewField = New CLS_Template_Fields()
            With NewField
                .BaseField = 8
                .Coord_X = 5
                .Coord_Y = 68
                .Description = "Cancelados"
                .FieldName = "CANCELADOS"
                .FieldType = "NUMERO"
                .isMandatory = True
                .Letter = "B"
                .SectionType = "E"c
                .TabIndex = 8
                .Unique = False
            End With
            GetTemplateFieldCollection.Add(NewField)

            NewField = New CLS_Template_Fields()
            With NewField
                .BaseField = 10
                .Coord_X = 5
                .Coord_Y = 89
                .Description = "Total CFDI"
                .FieldName = "TOTAL"
                .FieldType = "NUMERO"
                .isMandatory = True
                ' Refers to the letters set on VIGENTES (A) and CANCELADOS (B), so changing either
                ' Letter requires editing this string. Fields with a Formula carry no Letter of
                ' their own.
                .Formula = "A + B"
                .SectionType = "E"c
                .TabIndex = 10
                .Unique = False
            End With
            GetTemplateFieldCollection.Add(NewField)

            NewField = New CLS_Template_Fields()
            With NewField
                .BaseField = 12
                .Coord_X = 5
                .Coord_Y = 110
                .Description = "Subtotal"
                .FieldName = "SUBTOTAL"
                ' SUBTOTAL, DESCUENTO and TOTAL_MONETARIO have neither a Letter nor a Formula, so
                ' no formula in this template refers to them.
                .FieldType = "NUMERO"
                .isMandatory = True
                .SectionType = "E"c
                .TabIndex = 12
                .Unique = False
            End With
            GetTemplateFieldCollection.Add(NewField)

            NewField = New CLS_Template_Fields()
            With NewField
                .BaseField = 14
                .Coord_X = 5
                .Coord_Y = 131
                .Description = "Descuento"
                .FieldName = "DESCUENTO"
                .FieldType = "NUMERO"
                .isMandatory = True
                .SectionType = "E"c
                .TabIndex = 14
                .Unique = False
            End With
            GetTemplateFieldCollection.Add(NewField)

            NewField = New CLS_Template_Fields()
            With NewField
                .BaseField = 16
                .Coord_X = 5
                .Coord_Y = 152
                .Description = "Total Monetario"
                .FieldName = "TOTAL_MONETARIO"
                .FieldType = "NUMERO"
                .isMandatory = True
                .SectionType = "E"c
                .TabIndex = 16
                .Unique = False
            End With
            GetTemplateFieldCollection.Add(NewField)

            NewField = New CLS_Template_Fields()
            With NewField
                .BaseField = 18
                ' The second column starts here: X moves to 350 and Y restarts at 5, for the
                ' withheld-tax fields.
                .Coord_X = 350
                .Coord_Y = 5
                .Description = "ISR Retenido"
                .FieldName = "RET_ISR"
                .FieldType = "NUMERO"
                .isMandatory = True
                .Letter = "C"
                .SectionType = "E"c
                .TabIndex = 18
                .Unique = False
            End With
            GetTemplateFieldCollection.Add(NewField)

            NewField = New CLS_Template_Fields()
            With NewField
                .BaseField = 20
                .Coord_X = 350
                .Coord_Y = 26
                .Description = "IVA Retenido"
                .FieldName = "RET_IVA"
                .FieldType = "NUMERO"
                .isMandatory = True
                .Letter = "D"
                .SectionType = "E"c
                .TabIndex = 20
                .Unique = False
            End With
            GetTemplateFieldCollection.Add(NewField)

            NewField = New CLS_Template_Fields()
            With NewField
                .BaseField = 22
                .Coord_X = 350
                .Coord_Y = 47
                .Description = "IEPS Retenido"
                .FieldName = "RET_IEPS"
                .FieldType = "NUMERO"
                .isMandatory = True
                .Letter = "E"
                .SectionType = "E"c
                .TabIndex = 22
                .Unique = False
            End With
            GetTemplateFieldCollection.Add(NewField)

            NewField = New CLS_Template_Fields()
            With NewField
                .BaseField = 24
                .Coord_X = 350
                .Coord_Y = 68
                .Description = "Total Retenido"
                .FieldName = "RET_TOTAL"
                .FieldType = "NUMERO"
                .isMandatory = True
                ' Sums the three withheld fields by their letters C, D and E.
                .Formula = "C + D + E"
                .SectionType = "E"c
                .TabIndex = 24
                .Unique = False
            End With
            GetTemplateFieldCollection.Add(NewField)

            NewField = New CLS_Template_Fields()
            With NewField
                .BaseField = 26
                ' The third column, at X = 695, holds the transferred-tax fields and again starts
                ' at Y = 5.
                .Coord_X = 695
                .Coord_Y = 5
                .Description = "IVA Trasladado"
                .FieldName = "TRAS_IVA"
                .FieldType = "NUMERO"
                .isMandatory = True
                .Letter = "F"
                .SectionType = "E"c
                .TabIndex = 26
                .Unique = False
            End With
            GetTemplateFieldCollection.Add(NewField)

            NewField = New CLS_Template_Fields()
            With NewField
                .BaseField = 28
                .Coord_X = 695
                .Coord_Y = 26
                .Description = "IEPS Trasladado"
                .FieldName = "TRAS_IEPS"
                .FieldType = "NUMERO"
                .isMandatory = True
                .Letter = "G"
                .SectionType = "E"c
                .TabIndex = 28
                .Unique = False
            End With
            GetTemplateFieldCollection.Add(NewField)

            NewField = New CLS_Template_Fields()
            With NewField
                .BaseField = 30
                .Coord_X = 695
                .Coord_Y = 47
                .Description = "Total Trasladado"
                .FieldName = "TRAS_TOTAL"
                .FieldType = "NUMERO"
                .isMandatory = True
                ' Sums TRAS_IVA (F) and TRAS_IEPS (G).
                .Formula = "F + G"
                .SectionType = "E"c
                .TabIndex = 30
                .Unique = False
            End With
            ' Last field added; the collection now holds 15 entries and is returned through the
            ' function name.
            GetTemplateFieldCollection.Add(NewField)
        End Function

#End Region
    End Class
End Namespace
