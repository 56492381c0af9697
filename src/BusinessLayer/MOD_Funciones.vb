' Shared helpers for a book and template store: they look up a book's header table name and id in
' dbMAESTRA and dbCONF_BLOQ, read empty header or detail schemas, add field definitions to a
' template, and create books with their tables. Book creation runs in a fixed order. CreateBook
' checks that the name is free, saves a template, then the template overload saves the book record
' and builds its tables through CLS_Book. Other routines stand alone: time-string validation, a
' formatted key derived from an application key and a user name together with its checker, file
' reading, filling nulls in a DataSet, per-project connection and satellite checks, widening a
' text column, and row locking inside a caller's transaction. Several routines rethrow database
' errors, while others turn them into -1, 0, Nothing or a message.
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors

Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer

Namespace BusinessLayer
    Public Module MOD_Funciones


#Region "AltasAutomáticas"

        ''' <summary>
        ''' Looks up the header table (tab_enc) of an active book (estatus 'A') whose des_bloq
        ''' equals BookName, joining dbMAESTRA to dbCONF_BLOQ on CVE_BLOQ. Single quotes in the name
        ''' are doubled before the name goes into the SQL text. Returns the trimmed tab_enc of the
        ''' first matching row, or an empty string when the name is blank or no active row matches.
        ''' </summary>
        Function GetHeaderTableNameConcentrador(ByVal BookName As String, ByVal conString As String) As String
            Try
                Dim dtTemplate As New DataTable
                If BookName IsNot Nothing AndAlso BookName.Trim() <> String.Empty Then
                    Dim Query As String = String.Format("select tab_enc from dbMAESTRA m inner join dbCONF_BLOQ b on m.CVE_BLOQ=b.CVE_BLOQ where (b.estatus='A')and(b.des_bloq='{0}')", BookName.Replace("'", "''"))
                    Dim DAO As New LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.CLS_BaseDataObject
                    ' The query runs on conString, the caller's connection, not on the system
                    ' connection that GetHeaderTableSchema uses.
                    dtTemplate = LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(Query, conString)
                    If dtTemplate IsNot Nothing AndAlso dtTemplate.Rows.Count > 0 Then
                        Return dtTemplate.Rows(0).Item("tab_enc").ToString.Trim()
                    End If
                End If
                Return ""
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Same lookup as the name overload but keyed on cve_bloq. A BookId of 0 or below skips the
        ''' query and returns an empty string.
        ''' </summary>
        Function GetHeaderTableNameConcentrador(ByVal BookId As Integer, ByVal conString As String) As String
            Try
                If BookId > 0 Then
                    Dim dtTemplate As DataTable
                    Dim Query As String = String.Format("select tab_enc from dbMAESTRA m inner join dbCONF_BLOQ b on m.CVE_BLOQ=b.CVE_BLOQ where (b.estatus='A')and(b.cve_bloq={0})", BookId.ToString())
                    dtTemplate = LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(Query, conString)
                    If dtTemplate IsNot Nothing AndAlso dtTemplate.Rows.Count > 0 Then
                        Return dtTemplate.Rows(0).Item("tab_enc").ToString.Trim()
                    End If
                End If
                Return ""
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Returns an empty DataTable that carries the column layout of a book's header table.
        ''' Returns Nothing when BookName is blank or no header table name is found. The table name
        ''' comes from CLS_MAESTRA.GetHeaderTableName, not from the Concentrador lookups above.
        ''' </summary>
        Public Function GetHeaderTableSchema(ByVal BookName As String) As DataTable
            Dim dtData As DataTable = Nothing
            Try
                Dim Query As String
                Dim nombretabla As String

                GetHeaderTableSchema = Nothing

                If BookName Is Nothing OrElse BookName.Trim() = "" Then Exit Function

                With New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
                    nombretabla = .GetHeaderTableName(BookName)
                End With

                If String.IsNullOrEmpty(nombretabla) OrElse nombretabla.Trim = "" Then Exit Function

                ' The condition 1>2 is always false, so the query returns no rows and only the
                ' column schema is loaded.
                Query = $"select * from {nombretabla} where (1>2)"

                ' Runs through CONFIG.SystemConnectionString, not through a connection given by
                ' the caller.
                dtData = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(Query, CONFIG.SystemConnectionString)
                GetHeaderTableSchema = dtData
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Detail-table counterpart of GetHeaderTableSchema. It resolves the detail table name
        ''' through CLS_MAESTRA and returns that table's empty schema, or Nothing for a blank name
        ''' or an unknown table.
        ''' </summary>
        Public Function GetDetailsTableSchema(ByVal BookName As String) As DataTable
            Dim dtData As DataTable = Nothing
            Try
                Dim Query As String
                Dim nombretabla As String

                GetDetailsTableSchema = Nothing

                If BookName Is Nothing OrElse BookName.Trim() = "" Then Exit Function

                With New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
                    nombretabla = .GetDetailTableName(BookName)
                End With

                If String.IsNullOrEmpty(nombretabla) OrElse nombretabla.Trim = "" Then Exit Function

                Query = $"select * from {nombretabla} where (1>2)"

                Dim _dao As New LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.CLS_BaseDataObject
                ' Unlike the header version, this query goes through CLS_BaseDataObject, with its
                ' other two arguments passed as Nothing instead of an explicit connection string.
                dtData = _dao.ExecuteDatatable(Query, Nothing, Nothing)
                GetDetailsTableSchema = dtData
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Returns the cve_bloq of the active book named BookName, or 0 when the name is blank or
        ''' no active row matches.
        ''' </summary>
        Function GetBookIdConcentrador(ByVal BookName As String, ByVal conString As String) As Integer
            Dim dtTemplate As New DataTable
            Try
                If BookName IsNot Nothing AndAlso BookName.Trim() <> String.Empty Then
                    Dim Query As String = String.Format("select b.cve_bloq from dbCONF_BLOQ b where (b.estatus='A')and(b.des_bloq='{0}')", BookName.Replace("'", "''"))
                    dtTemplate = LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(Query, conString)
                    If dtTemplate IsNot Nothing AndAlso dtTemplate.Rows.Count > 0 Then
                        ' The column value is taken as trimmed text and converted implicitly to
                        ' the Integer return type.
                        Return dtTemplate.Rows(0).Item("cve_bloq").ToString.Trim()
                    End If
                End If
                Return 0
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Adds one field definition to template TemplateId unless a field with the same Nombre
        ''' already exists for that Cve_Doc. The existence check builds a sample object holding only
        ''' those two values and passes it to SimpleHelp_FindBy. Text, date and yes/no fields are
        ''' stored as CLS_DOC_GRL01 rows, numeric fields as CLS_Doc_Num03 rows. Returns the Insert
        ''' result, 0 when the field already exists or FieldType matches no case, and -1 after
        ''' writing the error to the console.
        ''' </summary>
        Function CheckFieldinTemplate(ByVal nField As Integer, ByVal FieldType As LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.FieldType,
                                      ByVal FieldName As String, ByVal TemplateId As Integer, ByVal Documentation As String, ByVal Length As Integer) As Integer
            Dim intResult As Integer = 0
            Try
                'Variable de configuración
                Select Case FieldType
                    Case LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.FieldType.Texto
                        Dim DOC_GRL01_ = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01
                        DOC_GRL01_.Nombre = FieldName
                        DOC_GRL01_.Cve_Doc = TemplateId

                        Dim GRlArr As LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01() = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01.SimpleHelp_FindBy(DOC_GRL01_)
                        If GRlArr Is Nothing OrElse GRlArr.Length = 0 Then
                            Dim DOC_GRL01 As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01()
                            ' Layout comes from the field's position, stepping 20 in Coord_Y and 4
                            ' in Idx_Tab per field. For example, nField 3 gives Coord_Y 60 and
                            ' Idx_Tab 12, and nField 4 gives 80 and 16.
                            DOC_GRL01.Coord_Y = nField * 20
                            DOC_GRL01.Cve_Doc = TemplateId
                            ' In this overload FieldName is written to both Dato_Gen and Nombre;
                            ' the longer overload puts FieldDescription in Dato_Gen.
                            DOC_GRL01.Dato_Gen = FieldName
                            DOC_GRL01.Documentacion = Documentation
                            DOC_GRL01.Idx_Tab = nField * 4
                            DOC_GRL01.Longitud = Length
                            DOC_GRL01.Nombre = FieldName
                            DOC_GRL01.O_Dato = "1"
                            DOC_GRL01.Plantilla = TemplateId
                            DOC_GRL01.Tipo_Sec = "E"

                            intResult = DOC_GRL01.Insert()
                        End If
                    Case LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.FieldType.Fecha
                        Dim DOC_GRL01_ = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01
                        DOC_GRL01_.Nombre = FieldName
                        DOC_GRL01_.Cve_Doc = TemplateId

                        Dim DateArr As LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01() = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01.SimpleHelp_FindBy(DOC_GRL01_)
                        If DateArr Is Nothing OrElse DateArr.Length = 0 Then
                            Dim DOC_GRL01 As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01()
                            DOC_GRL01.Coord_Y = nField * 20
                            DOC_GRL01.Cve_Doc = TemplateId
                            DOC_GRL01.Dato_Gen = FieldName
                            DOC_GRL01.Documentacion = Documentation
                            DOC_GRL01.Idx_Tab = nField * 4
                            DOC_GRL01.Longitud = Length
                            DOC_GRL01.Nombre = FieldName
                            DOC_GRL01.O_Dato = "1"
                            ' Date fields are built exactly like text fields except for F_Obs "1".
                            DOC_GRL01.F_Obs = "1"
                            DOC_GRL01.Plantilla = TemplateId
                            DOC_GRL01.Tipo_Sec = "E"

                            intResult = DOC_GRL01.Insert()
                        End If
                    Case LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.FieldType.SINO
                        Dim DOC_GRL01_ = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01
                        DOC_GRL01_.Nombre = FieldName
                        DOC_GRL01_.Cve_Doc = TemplateId

                        Dim GRlArr As LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01() = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01.SimpleHelp_FindBy(DOC_GRL01_)
                        If GRlArr Is Nothing OrElse GRlArr.Length = 0 Then
                            Dim DOC_GRL01 As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01()
                            DOC_GRL01.Coord_Y = nField * 20
                            DOC_GRL01.Cve_Doc = TemplateId
                            DOC_GRL01.Dato_Gen = FieldName
                            DOC_GRL01.Documentacion = Documentation
                            ' Yes/no fields are marked with F_Obs "3"; otherwise they are built
                            ' like text fields.
                            DOC_GRL01.F_Obs = "3"
                            DOC_GRL01.Idx_Tab = nField * 4
                            DOC_GRL01.Longitud = Length
                            DOC_GRL01.Nombre = FieldName
                            DOC_GRL01.O_Dato = "1"
                            DOC_GRL01.Plantilla = TemplateId
                            DOC_GRL01.Tipo_Sec = "E"

                            intResult = DOC_GRL01.Insert()
                        End If
                    Case LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.FieldType.Numero
                        ' For numeric fields the existence check looks only in CLS_Doc_Num03, not
                        ' in CLS_DOC_GRL01.
                        Dim NUM = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_Doc_Num03
                        NUM.Nombre = FieldName
                        NUM.Cve_Doc = TemplateId
                        Dim GRlArr As LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_Doc_Num03() = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_Doc_Num03.SimpleHelp_FindBy(NUM)
                        If GRlArr Is Nothing OrElse GRlArr.Length = 0 Then
                            ' No Longitud is set on numeric fields; Length is used only by the
                            ' text, date and yes/no cases.
                            Dim Doc_Num = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_Doc_Num03()
                            Doc_Num.Coord_Y = nField * 20
                            Doc_Num.Cve_Doc = TemplateId
                            Doc_Num.Dato_Num = FieldName
                            Doc_Num.Documentacion = Documentation
                            Doc_Num.Idx_Tab = nField * 4
                            Doc_Num.Nombre = FieldName
                            Doc_Num.O_Num = "1"
                            Doc_Num.Plantilla = TemplateId
                            Doc_Num.Tipo_Sec = "E"

                            intResult = Doc_Num.Insert()
                        End If

                End Select
                Return intResult
            Catch ex As Exception
                ' Errors are not rethrown here. The message goes to the console and -1 is
                ' returned, whereas the longer overload rethrows.
                Console.WriteLine("Error en la función Functions.FieldCreation: " & ex.Message)
                Return -1
            End Try
        End Function
        ''' <summary>
        ''' Extended CheckFieldinTemplate with the same existence check, layout and return values,
        ''' except that exceptions are rethrown. FieldDescription goes to Dato_Gen, SearchField to
        ''' CmpBase, and Mandatory sets the required flag. Width is applied only to text fields.
        ''' HelpId is applied only to text fields (C_Dato) and numeric fields (C_Num), so date and
        ''' yes/no fields ignore it.
        ''' </summary>
        Function CheckFieldinTemplate(ByVal nField As Integer, ByVal FieldType As LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.FieldType,
                                      ByVal FieldName As String, ByVal FieldDescription As String, ByVal TemplateId As Integer, ByVal Documentation As String,
                                      ByVal Length As Integer, ByVal Width As Integer, ByVal Mandatory As Boolean, ByVal HelpId As Integer, ByVal SearchField As String) As Integer
            Dim intResult As Integer = 0
            Try
                'Variable de configuración
                Select Case FieldType
                    Case LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.FieldType.Texto
                        Dim DOC_GRL01_ = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01
                        DOC_GRL01_.Nombre = FieldName
                        DOC_GRL01_.Cve_Doc = TemplateId

                        Dim GRlArr As LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01() = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01.SimpleHelp_FindBy(DOC_GRL01_)
                        If GRlArr Is Nothing OrElse GRlArr.Length = 0 Then
                            Dim DOC_GRL01 As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01()
                            DOC_GRL01.CmpBase = SearchField
                            DOC_GRL01.Coord_Y = nField * 20
                            DOC_GRL01.Cve_Doc = TemplateId
                            DOC_GRL01.Dato_Gen = FieldDescription
                            DOC_GRL01.Documentacion = Documentation
                            DOC_GRL01.Idx_Tab = nField * 4
                            DOC_GRL01.Longitud = Length
                            DOC_GRL01.Nombre = FieldName
                            DOC_GRL01.O_Dato = "1"
                            DOC_GRL01.Plantilla = TemplateId
                            DOC_GRL01.Tipo_Sec = "E"
                            DOC_GRL01.Width = Width
                            ' This assignment overrides the O_Dato "1" set above, so Mandatory =
                            ' False stores "0"; the date and yes/no cases end the same way.
                            DOC_GRL01.O_Dato = IIf(Mandatory, "1", "0")
                            DOC_GRL01.C_Dato = HelpId
                            intResult = DOC_GRL01.Insert()
                        End If
                    Case LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.FieldType.Fecha
                        Dim DOC_GRL01_ = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01
                        DOC_GRL01_.Nombre = FieldName
                        DOC_GRL01_.Cve_Doc = TemplateId

                        Dim GRlArr As LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01() = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01.SimpleHelp_FindBy(DOC_GRL01_)
                        If GRlArr Is Nothing OrElse GRlArr.Length = 0 Then
                            Dim DOC_GRL01 As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01()
                            DOC_GRL01.CmpBase = SearchField
                            DOC_GRL01.Coord_Y = nField * 20
                            DOC_GRL01.Cve_Doc = TemplateId
                            DOC_GRL01.Dato_Gen = FieldDescription
                            DOC_GRL01.Documentacion = Documentation
                            DOC_GRL01.Idx_Tab = nField * 4
                            DOC_GRL01.Longitud = Length
                            DOC_GRL01.Nombre = FieldName
                            DOC_GRL01.O_Dato = "1"
                            DOC_GRL01.F_Obs = "1"
                            DOC_GRL01.Plantilla = TemplateId
                            DOC_GRL01.Tipo_Sec = "E"

                            DOC_GRL01.O_Dato = IIf(Mandatory, "1", "0")
                            intResult = DOC_GRL01.Insert()
                        End If
                    Case LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.FieldType.SINO
                        Dim DOC_GRL01_ = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01
                        DOC_GRL01_.Nombre = FieldName
                        DOC_GRL01_.Cve_Doc = TemplateId

                        Dim GRlArr As LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01() = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01.SimpleHelp_FindBy(DOC_GRL01_)
                        If GRlArr Is Nothing OrElse GRlArr.Length = 0 Then
                            Dim DOC_GRL01 As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_DOC_GRL01()
                            DOC_GRL01.CmpBase = SearchField
                            DOC_GRL01.Coord_Y = nField * 20
                            DOC_GRL01.Cve_Doc = TemplateId
                            DOC_GRL01.Dato_Gen = FieldDescription
                            DOC_GRL01.Documentacion = Documentation
                            DOC_GRL01.F_Obs = "3"
                            DOC_GRL01.Idx_Tab = nField * 4
                            DOC_GRL01.Longitud = Length
                            DOC_GRL01.Nombre = FieldName
                            DOC_GRL01.Plantilla = TemplateId
                            DOC_GRL01.Tipo_Sec = "E"

                            DOC_GRL01.O_Dato = IIf(Mandatory, "1", "0")
                            intResult = DOC_GRL01.Insert()
                        End If
                    Case LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.FieldType.Numero
                        Dim NUM = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_Doc_Num03
                        NUM.Nombre = FieldName
                        NUM.Cve_Doc = TemplateId
                        Dim GRlArr As LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_Doc_Num03() = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_Doc_Num03.SimpleHelp_FindBy(NUM)
                        If GRlArr Is Nothing OrElse GRlArr.Length = 0 Then
                            Dim Doc_Num = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_Doc_Num03()
                            Doc_Num.CmpBase = SearchField
                            Doc_Num.Coord_Y = nField * 20
                            Doc_Num.Cve_Doc = TemplateId
                            Doc_Num.Dato_Num = FieldDescription
                            Doc_Num.Documentacion = Documentation
                            Doc_Num.Idx_Tab = nField * 4
                            Doc_Num.Nombre = FieldName
                            Doc_Num.O_Num = "1"
                            Doc_Num.Plantilla = TemplateId
                            Doc_Num.Tipo_Sec = "E"
                            ' Mandatory overrides the O_Num "1" assigned a few lines earlier,
                            ' giving "1" or "0".
                            Doc_Num.O_Num = IIf(Mandatory, "1", "0")
                            Doc_Num.C_Num = HelpId
                            intResult = Doc_Num.Insert()
                        End If
                End Select
                Return intResult
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Creates a new book together with its own template. When BookName is not taken, it saves
        ''' a template of TemplateType 2, described by the book name and sized by HeaderHeight. It
        ''' then passes that template to the overload below, which saves the book and builds its
        ''' tables. Returns the new book id; a taken name or a failed save raises an exception with
        ''' a Spanish message.
        ''' </summary>
        Function CreateBook(ByVal BookName As String, ByVal Description As String, ByVal IsForModule As Boolean, ByVal Interno As Boolean, ByVal HeaderHeight As Short, ByVal ConnectionString As String) As Integer
            Try
                Dim book As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book() With {.ConnectionString = ConnectionString}
                If Not book.ChkifBookExists(BookName) Then
                    Dim id As Integer
                    Dim Template As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template
                    Template.Description = BookName
                    Template.PnlHeight = HeaderHeight
                    Template.TemplateType = 2
                    id = Template.Save()
                    ' The id is copied onto the template because the overload below rejects a
                    ' template whose Id is 0 or less.
                    Template.Id = id
                    ' Only a negative id is treated as a failed save here. An id of 0 passes this
                    ' test but is then rejected by the overload's Id <= 0 check with a different
                    ' message.
                    If id < 0 Then
                        Throw New Exception("Ocurrió un problema por lo cual no se pudo crear la plantilla.")
                    Else
                        ' The book is saved through the given connection string with the given
                        ' Interno flag. A template saved above remains if this call throws.
                        Return CreateBook(BookName, Description, IsForModule, Template, Interno, ConnectionString)
                    End If
                Else
                    Throw New Exception("Ya existe un book con ese nombre.")
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Saves a book record tied to an already saved template and creates the book's header and
        ''' detail tables. The duplicate-name check is repeated here, so callers who use this
        ''' overload directly get the same rejection. A new book starts with both InitialFolio and
        ''' ActualFolio at 1.
        ''' </summary>
        Function CreateBook(ByVal BookName As String, ByVal Description As String, ByVal IsForModule As Boolean, ByVal Template As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template, ByVal Interno As Boolean, ByVal ConnectionString As String) As Integer
            Try
                'Creamos el Book
                Dim book As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book() With {.ConnectionString = ConnectionString}
                If Not book.ChkifBookExists(BookName) Then
                    If Template Is Nothing OrElse Template.Id <= 0 Then
                        Throw New Exception("No ha especificado los datos de la plantilla.")
                    Else
                        Dim BookInfo As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo
                        With BookInfo
                            .InitialFolio = 1
                            .ActualFolio = 1
                            .Description = Description
                            .IsInternalBook = Interno
                            .IsForModule = IsForModule
                            .Name = BookName
                            .TemplateId = Template.Id
                        End With

                        ' Save runs before table creation. If CreateNormalBookTables then returns
                        ' a negative value, the exception is raised after the book record has
                        ' already been saved.
                        Dim Id As Integer = book.Save(BookInfo)
                        If Id < 0 Then
                            Throw New Exception("Ocurrió un problema por lo cual no se pudo crear el book.")
                        Else
                            'Creamos las tablas
                            Dim rtn As Integer = book.CreateNormalBookTables(BookInfo)
                            If rtn < 0 Then
                                Throw New Exception("Ocurrió un problema por lo cual no se pudo crear la tabla de encabezado y detalle.")
                            Else
                                Return Id
                            End If
                        End If
                    End If
                Else
                    Throw New Exception("Ya existe un book con ese nombre.")
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Variant of the template CreateBook for a template given only by id. The book is always
        ''' marked IsForModule and carries the monthly flag instead of the internal flag. Its tables
        ''' are built by CreateBookTablesOnlyFixedFields from the saved book id rather than from
        ''' BookInfo. Returns the new id, or throws on a taken name, a template id of 0 or below, a
        ''' negative save result or a False table result.
        ''' </summary>
        Function CreateBookOnlyWithFixedFields(ByVal BookName As String, ByVal Description As String, ByVal IsMonthlyBook As Boolean, ByVal TemplateId As Integer, ByVal ConnectionString As String) As Integer
            Try
                'Creamos el Book
                Dim book As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book() With {.ConnectionString = ConnectionString}
                If Not book.ChkifBookExists(BookName) Then
                    If TemplateId <= 0 Then
                        Throw New Exception("No ha especificado los datos de la plantilla.")
                    Else
                        Dim BookInfo As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo
                        With BookInfo
                            .InitialFolio = 1
                            .ActualFolio = 1
                            .Description = Description
                            .isMonthlyBook = IsMonthlyBook
                            .Name = BookName
                            .TemplateId = TemplateId
                            .IsForModule = True
                        End With

                        Dim Id As Integer = book.Save(BookInfo)
                        If Id < 0 Then
                            Throw New Exception("Ocurrió un problema por lo cual no se pudo crear el book.")
                        Else
                            'Creamos las tablas
                            Dim rtn As Boolean = book.CreateBookTablesOnlyFixedFields(Id)
                            If rtn = False Then
                                Throw New Exception("Ocurrió un problema por lo cual no se pudo crear la tabla de encabezado y detalle.")
                            Else
                                Return Id
                            End If
                        End If
                    End If
                Else
                    Throw New Exception("Ya existe un book con ese nombre.")
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Normalizes an RFC string by trimming it and removing every hyphen and space. For
        ''' example, " AB-12 3 " becomes "AB123". Nothing or an empty string is returned unchanged.
        ''' </summary>
        Public Function ParseRfcString(ByVal Rfc As String) As String
            Dim rtn As String = Rfc
            If Not String.IsNullOrEmpty(Rfc) Then
                rtn = Rfc.Trim()
                rtn = Replace(rtn, "-", "")
                rtn = Replace(rtn, " ", "")
            End If
            Return rtn
        End Function
#End Region


        Public Function gfncIsTimeValid(ByVal strTime As String, Optional ByVal strTimeOptional As Boolean = True) As Boolean
            'Procedimiento que parsea una hora del tipo "13:59" o "03:45 PM" y devolverá verdadero si está 
            'en formato válido o falso en caso contrario.
            'Parámetro de entrada:
            '   strTime:        hora a parsear.
            '   strTimeOptional:(opcional) Si es verdadero y 'strTime' es vacía devolverá verdadero; en cualquier otro caso devolverá falso.
            'Valor de retorno:
            '   Un valor lógico que indica si la hora está en formato válido.
            Dim strHH As String, strMM As String


            ' All spaces are removed first, so "03:45 PM" becomes "03:45PM" (7 characters). "
            ' 9:05" becomes "9:05" and fails the length test, so the hour must have two digits.
            strTime = Replace(Trim(strTime), " ", "")

            Const TIME_SEPARATOR As String = ":"


            If strTime = "" Then
                If strTimeOptional Then
                    gfncIsTimeValid = True
                Else
                    gfncIsTimeValid = False
                End If
            ElseIf Len(strTime) < 5 Or Len(strTime) > 8 Then
                gfncIsTimeValid = False
            ElseIf Not (Mid(strTime, 3, 1) = TIME_SEPARATOR) Then
                gfncIsTimeValid = False
            Else
                strHH = Mid(strTime, 1, 2)
                strMM = Mid(strTime, 4, 2)
                ' And, not AndAlso, is used here, so both IsNumeric calls always run; either part
                ' being non-numeric fails.
                If Not (IsNumeric(strHH) And IsNumeric(strMM)) Then
                    gfncIsTimeValid = False
                ElseIf strHH < "0" Or strMM < "0" Then
                    gfncIsTimeValid = False
                ElseIf strHH < "0" Or strHH > "23" Then
                    gfncIsTimeValid = False
                ElseIf strMM < "0" Or strMM > "59" Then
                    gfncIsTimeValid = False
                Else
                    gfncIsTimeValid = True
                End If
            End If
        End Function
#Region "    Metodos para Crear Llave 11/06/2009"
        Private Const VALID_CHARACTERS As String = "0123456789ABCDEFGHJKLMNPQRSTUVWXYZ"
        ''' <summary>
        ''' Each &amp; in the format takes one generated character and other characters are kept as
        ''' separators, so the default format yields 16 characters in four groups of four.
        ''' </summary>
        Private Const DEFAULT_FORMAT As String = "&&&&-&&&&-&&&&-&&&&"
        ''' <summary>
        ''' Derives a formatted key from ApplicationKey and the trimmed, lower-cased UserName,
        ''' producing one character per &amp; in sFormat. Each character combines a user-name
        ''' character and an application-key character chosen by the loop counter. They are mixed by
        ''' XOR with masks taken modulo the alphabet length, and the result selects a character from
        ''' ValidCharacters. The same inputs always give the same key, which IsGoodKey relies on.
        ''' ApplicationKey must be non-empty because its length is used as a divisor, and a blank
        ''' UserName throws.
        ''' </summary>
        Public Function CreateKey(ByVal ApplicationKey As String,
                           ByVal UserName As String,
                           Optional ByVal sFormat As String = DEFAULT_FORMAT,
                           Optional ByVal ValidCharacters As String = VALID_CHARACTERS) As String

            Dim intTemp As Integer
            Dim strFinKey As String
            Dim strTemp As String
            Dim strUsePiece As String
            Dim strTempNumber As String
            Dim intTempNumber As Integer
            Dim intChar As Integer
            Dim sTempName As String
            'Creamos la llave
            strFinKey = String.Empty
            strTempNumber = String.Empty
            strTemp = String.Empty
            sTempName = String.Empty

            'Validamos las entradas
            sTempName = LCase(Trim(UserName))

            If Len(sTempName) = 0 Then Throw New Exception("Nombre de usuario no valido")

            'Create the key, individually encrypting each
            'character to produce a reversible result
            For intChar = 1 To CountAmpersands(sFormat)
                ' Positions wrap through Mod. For the user name "ana" (length 3), counters 1, 2, 3
                ' and 4 read positions 2, 3, 1 and 2. The application-key character on the next
                ' line is chosen the same way.
                strUsePiece = Mid(sTempName, (intChar Mod Len(sTempName)) + 1, 1)
                strTempNumber = Mid(ApplicationKey, (intChar Mod Len(ApplicationKey)) + 1, 1)
                ' The first mask lies in 1..Len(ValidCharacters), which is 1..34 by default. XOR
                ' with a character code below 128 keeps the result below 128, so Chr accepts it.
                intTempNumber = ((Asc(strTempNumber) * intChar * Len(ApplicationKey) + 1) Mod Len(ValidCharacters)) + 1
                strTemp = Chr(Asc(strUsePiece) Xor intTempNumber)
                ' This second mask uses the length of the untrimmed UserName. So " ana" and "ana"
                ' read the same characters from sTempName but can still produce different keys.
                intTempNumber = ((Asc(strTempNumber) * intChar * Len(UserName) + 1) Mod Len(ValidCharacters)) + 1
                ' Mod binds tighter than +, so intTemp falls in 1..Len(ValidCharacters), a valid
                ' 1-based position for Mid.
                intTemp = (Asc(Chr(Asc(strTemp) Xor intTempNumber)) Xor Asc(strTempNumber)) Mod Len(ValidCharacters) + 1
                strFinKey = strFinKey & Mid(ValidCharacters, intTemp, 1)
            Next

            ' VB Format fills each & of sFormat with the next key character in order and keeps the
            ' dashes of the default format between the groups.
            CreateKey = Format(strFinKey, sFormat)

        End Function

        Private Function CountAmpersands(ByVal Format As String) As Integer
            'Overview:
            '   Counts the ampersands in the passed format string.
            '   Used when generating the key.
            '
            'Note:  Called internally

            Dim intInc As Integer
            Dim intCount As Integer = 0
            ' Literal characters such as "-" are not counted; the count sets how many characters
            ' CreateKey generates.
            For intInc = 1 To Len(Format)
                If Mid(Format, intInc, 1) = "&" Then _
                 intCount = (intCount + 1)
            Next
            Return intCount

        End Function
        Public Function IsGoodKey(ByVal ApplicationKey As String,
                           ByVal UserName As String,
                           ByVal Key As String,
                           Optional ByVal sFormat As String = DEFAULT_FORMAT,
                           Optional ByVal ValidCharacters As String = VALID_CHARACTERS) As Boolean
            'Overview:
            '   Generates a key from the UserName, and compares it to the
            '   passed Key value. Returns True if the two keys match.
            '
            'Inputs:
            '   ApplicationKey:         Input; part of the key.
            '   UserName:               Input; part of the key.
            '   Key:                    Input; part of the key.
            '   [Format]:               Input; the format that will be used
            '                           when creating the key. Same as in 
            '                           CreateKey.
            '   [ValidCharacters]       List of characters that can be used to create
            '                           the key. Same for CreateKey.
            '
            '   Returns boolean
            '=======================================================================
            'Compare the key generated using the user name with the
            'key passed to the function. The CreateKey function
            'likely was used to generate the key initially

            If LCase(Trim(Key)) = LCase(CreateKey(ApplicationKey, UserName, sFormat, ValidCharacters)) Then
                ' Reached when Key, trimmed and compared without regard to case, equals a freshly
                ' generated key. Separators in Key must still sit where sFormat puts them.
                Return True
            Else
                Return False
            End If

        End Function

#End Region

        '#####################################################################################################'
        '#######################SECCION DE FUNCIONES ADICIONALES PARA VISUALMENTE CORRECTO###################'
        '#####################################################################################################'
        Public Function GetFileContents(ByVal FullPath As String,
                          Optional ByRef ErrInfo As String = "") As String
            ' ********************************************************************************
            '   Parameters: source path, optional error information (by reference)
            '
            '       Returns: Contents of the file
            '
            '       Notes: On Error, returns Nothing, and
            '                        fills ErrInfo with the error description
            '  ********************************************************************************
            Dim strContents As String
            Dim objReader As StreamReader
            Try

                ' StreamReader opened on a path reads with its default UTF-8 decoding and
                ' byte-order-mark detection.
                objReader = New StreamReader(FullPath)

                strContents = objReader.ReadToEnd()

                objReader.Close()

                Return strContents

            Catch Ex As Exception

                ' No Return follows the catch, so a failed read returns Nothing; ErrInfo is
                ' changed only on failure.
                ErrInfo = Ex.Message

            End Try

        End Function

        ''' <summary>
        ''' Replaces every DBNull or blank value in every table of dsXML with a default chosen by
        ''' column type. Returns 1 when the pass completes, including when dsXML is Nothing or has
        ''' no tables. Returns 0 if any assignment throws, and rows changed before the failure keep
        ''' their new values.
        ''' </summary>
        Public Function SetNullToDefaultValues(ByVal dsXML As DataSet) As Integer
            Dim defdate As Date
            Try
                If Not dsXML Is Nothing Then
                    If dsXML.Tables.Count > 0 Then
                        For Each dtTable As DataTable In dsXML.Tables
                            If dtTable.Rows.Count > 0 Then
                                For Each dtrRow As DataRow In dtTable.Rows
                                    For Each dccColumn As DataColumn In dtTable.Columns
                                        ' A value counts as empty when it is DBNull or its text
                                        ' trims to nothing. So "   " in a string column is
                                        ' replaced, while 0 in a numeric column is kept.
                                        If dtrRow(dccColumn.ColumnName) Is DBNull.Value OrElse dtrRow(dccColumn.ColumnName).ToString().Trim() = String.Empty Then

                                            defdate = New DateTime(2000, 1, 1)

                                            ' Defaults by type: "." for strings, 0 for Int32,
                                            ' Decimal and Double, 1 January 2000 for dates, False
                                            ' for Boolean, and a new default instance for any
                                            ' other value type.
                                            If dccColumn.DataType Is Type.GetType("System.String") Then
                                                dtrRow(dccColumn.ColumnName) = "."
                                            ElseIf dccColumn.DataType Is Type.GetType("System.Int32") Then
                                                dtrRow(dccColumn.ColumnName) = 0
                                            ElseIf dccColumn.DataType Is Type.GetType("System.DateTime") Then
                                                dtrRow(dccColumn.ColumnName) = defdate
                                            ElseIf dccColumn.DataType Is Type.GetType("System.Decimal") Then
                                                dtrRow(dccColumn.ColumnName) = CDec(0)
                                            ElseIf dccColumn.DataType Is Type.GetType("System.Double") Then
                                                dtrRow(dccColumn.ColumnName) = CDbl(0)
                                            ElseIf dccColumn.DataType Is Type.GetType("System.Boolean") Then
                                                dtrRow(dccColumn.ColumnName) = False
                                            ElseIf dccColumn.DataType.IsValueType Then
                                                dtrRow(dccColumn.ColumnName) = Activator.CreateInstance(dccColumn.DataType)
                                            Else
                                                ' For any other reference type the column itself is
                                                ' retyped to String before "." is stored, which
                                                ' changes the schema for all rows of that table.
                                                dccColumn.DataType = Type.GetType("System.String")
                                                dtrRow(dccColumn.ColumnName) = "."

                                            End If

                                        End If
                                    Next
                                Next
                            End If
                        Next
                    End If
                End If
                Return 1
            Catch SyEx As Exception
                Return 0
            End Try
        End Function
        ''' <summary>
        ''' Returns True when the first dot-separated part of ClientSQLVersion is below 9. A value
        ''' starting with "8." gives True, and one starting with "9." or "10." gives False. Only the
        ''' first part is read, and CInt must be able to convert it.
        ''' </summary>
        Public Function SQLIsLowerThan2005(ByVal ClientSQLVersion As String) As Boolean
            ' por facilidad utilizaremos la primer seccion del parametro
            Dim ArrayNameSqlVersion() As String = Split(ClientSQLVersion, ".")
            If ArrayNameSqlVersion IsNot Nothing AndAlso ArrayNameSqlVersion.Length > 0 AndAlso CInt(ArrayNameSqlVersion(0)) < 9 Then
                Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' Builds the eBook connection string for a project. A ProjectId of 0 or below returns the
        ''' system connection string. Otherwise the project is read through
        ''' CLS_Project.GetProjectFromSys, or through the license service proxy when that yields
        ''' Nothing. Its EbookServer, EbookUser, EbookPassword and EbookDatabase are then combined
        ''' by SqlHelper.BuildSQLConnectionString. Returns Nothing when no project with a positive
        ''' Id is found, or when any step throws, because the exception is swallowed.
        ''' </summary>
        Public Function GetProjectConnectionString(ByVal ProjectId As Integer) As String
            Try
                If (ProjectId <= 0) Then Return LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString
                Dim cls_LicenseServiceProxy As CoreFoundation.Chk_Net.BusinessLayer.CLS_LicenseServiceProxy = New CoreFoundation.Chk_Net.BusinessLayer.CLS_LicenseServiceProxy()
                cls_LicenseServiceProxy.LicenseServiceActive()

                'Consulta datos del Proyecto
                Dim Project As LORVAVEX.MINETRA.CoreFoundation.CHK_NET.EntityObjects.CLS_ProjectInfo = (New LORVAVEX.MINETRA.CoreFoundation.Chk_Net.BusinessLayer.CLS_Project).GetProjectFromSys(ProjectId)
                If (Project Is Nothing) Then Project = cls_LicenseServiceProxy.GetProject(ProjectId)
                If Project IsNot Nothing AndAlso Project.Id > 0 Then
                    Return LORVAVEX.PROCNASA.DataAccess.SqlHelper.BuildSQLConnectionString(Project.EbookServer, Project.EbookUser, Project.EbookPassword, Project.EbookDatabase)
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        Public Function GetSatelliteAlert(ByVal ProjectID As Integer, ByVal ProgramCode As String) As String
            Dim cnUser As String = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            If ProjectID > 0 Then GetProjectConnectionString(ProjectID)
            Return GetSatelliteAlert(cnUser, ProgramCode)
        End Function
        ''' <summary>
        ''' Checks that satellite ProgramCode is installed and active in the database reached by
        ''' ConnectionString. Returns Nothing when it is. Otherwise it returns a Spanish message for
        ''' the not-installed case, the not-activated case, or a connection error with the exception
        ''' text. No exception escapes, so callers test the result for Nothing.
        ''' </summary>
        Public Function GetSatelliteAlert(ByVal ConnectionString As String, ByVal ProgramCode As String) As String
            Try
                Dim DAO As New CoreFoundation.Chk_Net.BusinessLayer.CLS_SatelliteBAL With {.ConnectionString = ConnectionString}
                Dim Satelite As LORVAVEX.MINETRA.CoreFoundation.CHK_NET.EntityObjects.CLS_SatelliteInfo = DAO.GetSatellite(ProgramCode)
                If Satelite Is Nothing Then Return String.Format("El proyecto configurado no tiene instalado {0}.", ProgramCode)
                If Not Satelite.IsActive Then Return String.Format("El proyecto configurado no tiene activado {0}.", ProgramCode)
                Return Nothing
            Catch ex As Exception
                Return String.Format("No se pudo establecer la conexión con el proyecto configurado: {0}", ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Actualiza la longitud de la columna indicada
        ''' Solo soporta si la columna es tipo VARCHAR o NVARCHAR
        ''' </summary>
        ''' <param name="TableName"></param>
        ''' <param name="ColumnName"></param>
        ''' <param name="NewLength"></param>
        ''' <remarks></remarks>
        Sub AlterColumnVarchar(ByVal TableName As String, ByVal ColumnName As String, ByVal NewLength As Integer)
            Try
                If Not String.IsNullOrWhiteSpace(TableName) AndAlso
                    Not String.IsNullOrWhiteSpace(ColumnName) AndAlso
                    NewLength > 0 Then

                    ' The batch first reads the column's current maximum length from
                    ' INFORMATION_SCHEMA.COLUMNS and alters the column only when that length is
                    ' smaller, so the column is never narrowed.
                    Dim query As String = "declare @length int "
                    query += String.Format("select @length = character_maximum_length from information_schema.columns where table_name = '{0}' and column_name = '{1}' ", TableName.Replace("'", "''"), ColumnName.Replace("'", "''"))

                    ' Up to 4000, NewLength 100 widens a 50-character column to nvarchar(100) and
                    ' leaves a 200-character one unchanged. Above 4000 the column becomes
                    ' nvarchar(max) unless the reported length is already -1, which is the value
                    ' INFORMATION_SCHEMA gives for max columns.
                    If NewLength <= 4000 Then
                        ' If no matching column exists, @length stays NULL, the IF test is not
                        ' true and nothing is altered.
                        query += String.Format("if @length < {0} ", NewLength)
                        ' The new type is always nvarchar, so a varchar column is converted as it
                        ' is widened.
                        query += String.Format("alter table {0} alter column {1} nvarchar({2}) ", TableName, ColumnName, NewLength)
                    Else
                        query += "if @length <> -1 "
                        query += String.Format("alter table {0} alter column {1} nvarchar(max) ", TableName, ColumnName)
                    End If


                    ' The declare, lookup and conditional alter run as a single batch on the
                    ' system connection string.
                    LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(query, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                End If
            Catch ex As Exception
                ' Errors are rethrown with the method name in front of the original message.
                Throw New Exception($"AlterColumnVarchar: {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' Takes row locks on one document inside the caller's transaction. The UPDATE sets NUM_DOC
        ''' to itself in both the header and detail tables of BookName for rows with NUM_DOC = Id.
        ''' Other transactions that change those rows then wait until the caller commits or rolls
        ''' back. Returns what transaction.ExecuteNonQuery reports, or 0 when either table name is
        ''' blank.
        ''' </summary>
        Function LockBookByUpdate(ByVal BookName As String, ByVal Id As Integer, ByVal transaction As CLS_SqlCommandWithTransaction) As Integer
            Try
                Dim PAO = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
                Dim tableH As String = PAO.GetHeaderTableName(BookName)
                Dim tableD As String = PAO.GetDetailTableName(BookName)

                If Not String.IsNullOrWhiteSpace(tableH) AndAlso
                    Not String.IsNullOrWhiteSpace(tableD) Then

                    ' Both UPDATE statements go to the server as one batch separated by a line
                    ' break; Id is an Integer, so it is written as a plain number.
                    Dim query As String = $"UPDATE {tableH} SET NUM_DOC = NUM_DOC WHERE NUM_DOC = {Id} {vbCrLf}"
                    query += $"UPDATE {tableD} SET NUM_DOC = NUM_DOC WHERE NUM_DOC = {Id}"

                    Return transaction.ExecuteNonQuery(query)
                End If
            Catch ex As Exception
                Throw New Exception($"LockBookByUpdate :{ex.Message}")
            End Try
        End Function

    End Module
End Namespace
