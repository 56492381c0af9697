' Business-layer wrapper over DataLayer.CLS_VisoresSATDAL for EntityObjects.CLS_VisoresSATInfo
' records. It also builds the eBook book and template definition for the same data. The
' constructor creates one DAL instance. Every data method and the ConnectionString property share
' it, so a connection string set here applies to all later calls on the object. Data methods pass
' their arguments through unchanged and add one behaviour: any exception is replaced by a new
' Exception whose message is prefixed with the class and method name. Save is the only data method
' with its own logic, choosing insert or update from the Id. The template region never touches the
' DAL: GetBookStructure combines the class constants with the field list from
' GetTemplateFieldCollection into a CLS_BookStructure.
Namespace BusinessLayer
    ''' <summary>
    ''' The class keeps no state besides the DAL reference. It has no caching, so every read goes
    ''' back to the DAL, and two instances share nothing unless their DALs do.
    ''' </summary>
    Public Class CLS_VisoresSATBAL

#Region "CONSTANTES"
        ''' <summary>
        ''' GetBookStructure uses this as the book's Name, its HeaderTableName and the template's
        ''' Description, so renaming it changes all three together.
        ''' </summary>
        Public Const BookName As String = "VisoresSAT_ENC"
        ''' <summary>
        ''' Becomes the book's DetailTableName. Every field built in GetTemplateFieldCollection uses
        ''' SectionType "E", so none of them is given a different section.
        ''' </summary>
        Public Const BookNameDet As String = "VisoresSAT_DET"
        ''' <summary>
        ''' Used twice in GetBookStructure: as the book info Description, and again as the
        ''' description argument of the CLS_BookStructure constructor.
        ''' </summary>
        Public Const BookDescription As String = "Book para almacenar los visores de emitidas y recibidas del SAT"
        ''' <summary>
        ''' Assigned to the template's Version as a plain string; nothing in this class parses or
        ''' compares it.
        ''' </summary>
        Public Const TemplateVersion As String = "1.0.0.1"
#End Region

        ''' <summary>
        ''' Filled once in the constructor and never reassigned here. Because it is Protected, a
        ''' derived class can swap it, and ConnectionString plus every forwarding method will then
        ''' use the replacement.
        ''' </summary>
        Protected VisoresSATDAL As DataLayer.CLS_VisoresSATDAL

        ''' <summary>
        ''' Has no storage of its own: both accessors go straight to the DAL's property, so a read
        ''' returns whatever the DAL currently holds. The field is created in New, so the property
        ''' can be used immediately after construction.
        ''' </summary>
        Public Property ConnectionString() As String
            Get
                Return VisoresSATDAL.ConnectionString
            End Get
            Set(ByVal value As String)
                VisoresSATDAL.ConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' Creating the DAL here is what lets ConnectionString and every data method dereference
        ''' the field without a null check.
        ''' </summary>
        Public Sub New()
            VisoresSATDAL = New DataLayer.CLS_VisoresSATDAL
        End Sub

        ''' <summary>
        ''' Returns the DAL's DataTable exactly as received; this layer adds no filtering, sorting
        ''' or copying.
        ''' </summary>
        Public Function GetSimpleDatatable() As DataTable
            Try
                Return VisoresSATDAL.GetSimpleDatatable
            Catch ex As Exception
                ' The message is built as runtime type name, a dot, the method name from
                ' GetCurrentMethod inside this catch, a colon, the original message, then a
                ' newline. For example, a DAL failure with message "timeout" becomes
                ' "CLS_VisoresSATBAL.GetSimpleDatatable: timeout" plus Environment.NewLine. Only
                ' the text is carried over: the original is not attached as InnerException, so its
                ' type and stack trace do not reach callers. A derived class would show its own
                ' type name here.
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function
        ''' <summary>
        ''' The typed counterpart of GetSimpleDatatable. The list comes straight from the DAL with
        ''' no filtering or copying in this layer.
        ''' </summary>
        Public Function GetEntityObjects() As List(Of EntityObjects.CLS_VisoresSATInfo)
            Try
                Return VisoresSATDAL.GetEntityObjects
            Catch ex As Exception
                ' Every catch in this class throws plain System.Exception. Callers cannot tell
                ' failures apart by exception type, only by message text.
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function
        ''' <summary>
        ''' ObjInfo is handed over untouched. Which of its properties act as search criteria, and
        ''' how Nothing is treated, is decided entirely by the DAL.
        ''' </summary>
        Public Function FindBy(ByVal ObjInfo As EntityObjects.CLS_VisoresSATInfo) As List(Of EntityObjects.CLS_VisoresSATInfo)
            Try
                Return VisoresSATDAL.FindBy(ObjInfo)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Insert-or-update entry point. A zero Id means a new record; any other value means an
        ''' existing one.
        ''' </summary>
        Public Function Save(ByVal ObjInfo As EntityObjects.CLS_VisoresSATInfo) As Integer
            Try
                ' This throw sits inside the Try, so the Catch below rewraps it. The caller sees
                ' "CLS_VisoresSATBAL.Save: Sin datos en la entidad" followed by a newline.
                If ObjInfo Is Nothing Then Throw New Exception("Sin datos en la entidad")
                ' Only exactly 0 selects Insert. Any other Id, negative values included, goes to
                ' Update.
                If ObjInfo.Id = 0 Then
                    ' On this path Save returns the DAL's Insert result unchanged. ObjInfo.Id is
                    ' not assigned here, so the entity keeps Id 0 unless the DAL sets it.
                    Return VisoresSATDAL.Insert(ObjInfo)
                Else
                    ' Update's own return value, if any, is ignored. Save reports the caller's Id
                    ' instead.
                    VisoresSATDAL.Update(ObjInfo)
                    ' Returns the Id that came in. For example, an entity with Id 42 yields 42
                    ' whenever Update completes without throwing, whether or not any row actually
                    ' changed.
                    Return ObjInfo.Id
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function
        ''' <summary>
        ''' The Id is not validated here; 0 or negative values reach the DAL as given, and its
        ''' integer result is returned as is.
        ''' </summary>
        Public Function Delete(ByVal Id As Integer) As Integer
            Try
                Return VisoresSATDAL.Delete(Id)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' The year is passed through without range checking; the returned integer comes straight
        ''' from the DAL.
        ''' </summary>
        Public Function DeleteByYear(ByVal Year As Integer) As Integer
            Try
                Return VisoresSATDAL.DeleteByYear(Year)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function


        ''' <summary>
        ''' Takes no filter at all. The scope of what is removed is defined solely by the DAL member
        ''' of the same name.
        ''' </summary>
        Public Function DeleteAll() As Integer
            Try
                Return VisoresSATDAL.DeleteAll()
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' This class treats Destroy exactly like Delete, as a straight forward to the DAL. Any
        ''' difference between the two lies only in the DAL.
        ''' </summary>
        Public Function Destroy(ByVal Id As Integer) As Integer
            Try
                Return VisoresSATDAL.Destroy(Id)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function


        ''' <summary>
        ''' Year-scoped counterpart of Destroy; no validation of Year happens in this layer.
        ''' </summary>
        Public Function DestroyByYear(ByVal Year As Integer) As Integer
            Try
                Return VisoresSATDAL.DestroyByYear(Year)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Unfiltered counterpart of Destroy; like DeleteAll, it passes nothing to the DAL.
        ''' </summary>
        Public Function DestroyAll() As Integer
            Try
                Return VisoresSATDAL.DestroyAll()
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' The DateTime passes through unchanged, including its Kind and time of day.
        ''' GetVarEnvLastUpdate returns and SetVarEnvLastUpdate accepts the same type, so a value
        ''' can move between these calls without conversion.
        ''' </summary>
        Public Function DestroyBeforeLastUpdate(ByVal lastUpdate As DateTime) As Integer
            Try
                Return VisoresSATDAL.DestroyBeforeLastUpdate(lastUpdate)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function
#Region "REPORTES "
        ''' <summary>
        ''' Both year bounds and both enum filters go through unchecked. An inverted range such as
        ''' 2024 to 2020 reaches the DAL as is.
        ''' </summary>
        Public Function GetSimpleDatatableVersusVisoresSAT(ByVal ejercicioInicial As Integer, ByVal ejercicioFinal As Integer, ByVal origenSAT As EntityObjects.CLS_VisoresSATInfo.OrigenSATEnum, ByVal tipoCFDISAT As EntityObjects.CLS_VisoresSATInfo.CFDITipoEnum) As DataTable
            Try
                Return VisoresSATDAL.GetSimpleDatatableVersusVisoresSAT(ejercicioInicial, ejercicioFinal, origenSAT, tipoCFDISAT)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' List form of the same report. Its parameter list matches the DataTable version, and both
        ''' forward to same-named DAL members, so a change to one signature usually needs the other.
        ''' </summary>
        Public Function GetEntityObjectsVersusVisoresSAT(ByVal ejercicioInicial As Integer, ByVal ejercicioFinal As Integer, ByVal origenSAT As EntityObjects.CLS_VisoresSATInfo.OrigenSATEnum, ByVal tipoCFDISAT As EntityObjects.CLS_VisoresSATInfo.CFDITipoEnum) As List(Of EntityObjects.CLS_VisoresSATInfo)
            Try
                Return VisoresSATDAL.GetEntityObjectsVersusVisoresSAT(ejercicioInicial, ejercicioFinal, origenSAT, tipoCFDISAT)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Takes only the year range, no origin or CFDI-type filters. The bounds are not checked
        ''' for order here.
        ''' </summary>
        Public Function GetSimpleDatatableMonitorOfVisoresSAT(ByVal ejercicioInicial As Integer, ByVal ejercicioFinal As Integer) As DataTable
            Try
                Return VisoresSATDAL.GetSimpleDatatableMonitorOfVisoresSAT(ejercicioInicial, ejercicioFinal)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function
#End Region

        ''' <summary>
        ''' The bounds reach the DAL unchanged; this layer does not check that MinEjercicio is at
        ''' most MaxEjercicio.
        ''' </summary>
        Public Function GetEjercicios(ByVal MinEjercicio As Integer, ByVal MaxEjercicio As Integer) As DataTable
            Try
                Return VisoresSATDAL.GetEjercicios(MinEjercicio, MaxEjercicio)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function


#Region "VARIABLE DE ENTORNO "
        ''' <summary>
        ''' Each setting in this region has a Create, Get and Set method, all plain forwards. This
        ''' class imposes no call order among them and caches nothing, so every Get goes back to the
        ''' DAL.
        ''' </summary>
        Public Function CreateVarEnvLastUpdate() As Integer
            Try
                Return VisoresSATDAL.CreateVarEnvLastUpdate()
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Returns a non-nullable DateTime, unlike the nullable integer getters below, so there is
        ''' no Nothing case to test for.
        ''' </summary>
        Public Function GetVarEnvLastUpdate() As DateTime
            Try
                Return VisoresSATDAL.GetVarEnvLastUpdate()
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' The same DateTime type as DestroyBeforeLastUpdate takes, so a stored value can be fed
        ''' straight into that method.
        ''' </summary>
        Public Function SetVarEnvLastUpdate(ByVal LastUpdate As DateTime) As Integer
            Try
                Return VisoresSATDAL.SetVarEnvLastUpdate(LastUpdate)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Creates the decimal-limit setting through the DAL; the integer result is returned
        ''' unchanged.
        ''' </summary>
        Public Function CreateVarEnvLimitDecimals() As Integer
            Try
                Return VisoresSATDAL.CreateVarEnvLimitDecimals()
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Returns Integer?, so a Nothing from the DAL passes through. Callers must check HasValue
        ''' before using the number.
        ''' </summary>
        Public Function GetVarEnvLimitDecimals() As Integer?
            Try
                Return VisoresSATDAL.GetVarEnvLimitDecimals()
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Decimales is not range-checked here; negative or very large values reach the DAL
        ''' unchanged.
        ''' </summary>
        Public Function SetVarEnvLimitDecimals(ByVal Decimales As Integer) As Integer
            Try
                Return VisoresSATDAL.SetVarEnvLimitDecimals(Decimales)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Creates the rounding-style setting through the DAL; the integer result is returned
        ''' unchanged.
        ''' </summary>
        Public Function CreateVarEnvStyleOfRound() As Integer
            Try
                Return VisoresSATDAL.CreateVarEnvStyleOfRound()
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Returns a String, while SetVarEnvStyleOfRound takes a RoundSATEnum. Turning the stored
        ''' text back into the enum is left to the caller.
        ''' </summary>
        Public Function GetVarEnvStyleOfRound() As String
            Try
                Return VisoresSATDAL.GetVarEnvStyleOfRound()
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Accepts only the enum, but the matching getter returns text, so read and write use
        ''' different types.
        ''' </summary>
        Public Function SetVarEnvStyleOfRound(ByVal StyleRound As EntityObjects.CLS_VisoresSATInfo.RoundSATEnum) As Integer
            Try
                Return VisoresSATDAL.SetVarEnvStyleOfRound(StyleRound)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Forwards to the DAL member with exactly this name; it is the Create step for the setting
        ''' read and written by the two methods below.
        ''' </summary>
        Public Function CreateVarEnvTyperRFCRegimenesGeneration() As Integer
            Try
                Return VisoresSATDAL.CreateVarEnvTyperRFCRegimenesGeneration()
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Like the rounding style, this comes back as a String, while the setter below takes a
        ''' TypeClientRegimenGenerationEnum.
        ''' </summary>
        Public Function GetVarEnvTypeClientRegimenesGeneration() As String
            Try
                Return VisoresSATDAL.GetVarEnvTypeClientRegimenesGeneration()
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' The enum value is handed to the DAL unchanged; how it is stored is not decided here.
        ''' </summary>
        Public Function SetVarEnvTypeClientRegimenesGeneration(ByVal TypeGeneration As EntityObjects.CLS_VisoresSATInfo.TypeClientRegimenGenerationEnum) As Integer
            Try
                Return VisoresSATDAL.SetVarEnvTypeClientRegimenesGeneration(TypeGeneration)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Creates the starting-year setting through the DAL; the integer result is returned
        ''' unchanged.
        ''' </summary>
        Public Function CreateVarEnvYearInitGeneration() As Integer
            Try
                Return VisoresSATDAL.CreateVarEnvYearInitGeneration()
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function


        ''' <summary>
        ''' Nullable like the decimal limit, so Nothing means the DAL returned no year, and it is
        ''' passed on as is.
        ''' </summary>
        Public Function GetVarEnvYearInitGeneration() As Integer?
            Try
                Return VisoresSATDAL.GetVarEnvYearInitGeneration()
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' No range check on Year here; whatever integer is given reaches the DAL.
        ''' </summary>
        Public Function SetVarEnvYearInitGeneration(ByVal Year As Integer) As Integer
            Try
                Return VisoresSATDAL.SetVarEnvYearInitGeneration(Year)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Creates the module-name setting through the DAL; the integer result is returned
        ''' unchanged.
        ''' </summary>
        Public Function CreateVarEnvModuleGeneration() As Integer
            Try
                Return VisoresSATDAL.CreateVarEnvModuleGeneration()
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function


        ''' <summary>
        ''' Returned as text with no trimming or case change in this layer.
        ''' </summary>
        Public Function GetVarEnvModuleGeneration() As String
            Try
                Return VisoresSATDAL.GetVarEnvModuleGeneration()
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' ModuleName is not checked for Nothing or empty here; the DAL receives it as given.
        ''' </summary>
        Public Function SetVarEnvModuleGeneration(ByVal ModuleName As String) As Integer
            Try
                Return VisoresSATDAL.SetVarEnvModuleGeneration(ModuleName)
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
            End Try
        End Function

#End Region

#Region "TEMPLATE DEL MODULO "
        'METODOS PARA CREAR LA PLANTILLA O TEMPLATE DEL MODULO
        Public Function GetBookStructure(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
            ' This method has no Try/Catch, so errors from the eBook types reach the caller with
            ' their original type, unlike the data methods. Each call builds fresh objects and
            ' nothing is cached.
            Dim MySAPBookInfo As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            ' A new book starts at folio 1 with status Initial.
            MySAPBookInfo.ActualFolio = 1
            MySAPBookInfo.Description = BookDescription
            MySAPBookInfo.HeaderTableName = BookName
            MySAPBookInfo.DetailTableName = BookNameDet
            ' Marks the book as a module book. Name and HeaderTableName both take BookName, so the
            ' header table shares the book's name.
            MySAPBookInfo.IsForModule = True
            MySAPBookInfo.Name = BookName
            MySAPBookInfo.Status = CoreFoundation.eBook.EntityObjects.CLS_BookInfo.eStatus.Initial

            ' The template's Description reuses BookName, not BookDescription.
            Dim MyTemplateInfo As New CoreFoundation.eBook.BusinessLayer.CLS_Template
            MyTemplateInfo.Description = BookName
            ' The field list is rebuilt by GetTemplateFieldCollection on every call, so the
            ' template always reflects that method's current contents.
            MyTemplateInfo.Fields = GetTemplateFieldCollection()
            ' Template type is Assembly; the assembly itself is identified by the AssemblyName
            ' argument passed on below.
            MyTemplateInfo.TemplateType = CoreFoundation.eBook.EntityObjects.CLS_TemplateInfo.eType.Assembly
            MyTemplateInfo.Version = TemplateVersion

            ' AssemblyName goes in exactly as the caller supplied it. BookDescription appears both
            ' inside the book info and as its own constructor argument.
            Return New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, MySAPBookInfo, BookDescription, MyTemplateInfo)

        End Function

        Public Function GetTemplateFieldCollection() As CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
            ' Builds 33 fields: BaseField 1 to 15, then 32 and 33, then 16 to 31, in that Add
            ' order. Within this list every number from 1 to 33 is used once, so a new field needs
            ' a number outside that range. All fields share SectionType "E", Unique False and
            ' Width 150.
            Dim Collection As New CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
            Dim FieldInfo As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            ' BaseField and TabIndex are equal in every block here. Tab order therefore follows
            ' the number, not the Add order: fields 32 and 33 sit below field 15 on screen but are
            ' tabbed to last.
            FieldInfo.BaseField = 1
            FieldInfo.TabIndex = 1
            ' Layout is three columns at X 5, 350 and 695. Each column starts at Y 5, and each
            ' next field is 25 lower. Field 1 is at (5, 5), and the seventeenth field of column
            ' one ends at Y 405.
            FieldInfo.Coord_X = 5
            FieldInfo.Coord_Y = 5
            FieldInfo.Description = "Ejercicio Fiscal"
            FieldInfo.FieldName = "EJERCICIO"
            ' Numeric fields set no Length, unlike the text fields below. "n0" is the .NET
            ' standard numeric format with group separators and no decimals.
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = True
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "n0"
            FieldInfo.Documentation = "Año (Ejercicio Fiscal)"
            Collection.Add(FieldInfo)

            ' Each block starts from a new instance. Reusing the previous object would carry over
            ' properties this block does not set, such as Letter, DefaultValue or Formula.
            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 2
            FieldInfo.TabIndex = 2
            FieldInfo.Coord_X = 5
            FieldInfo.Coord_Y = 30
            FieldInfo.Description = "Consulta de Factura"
            FieldInfo.FieldName = "FACTURA_DIRECCION"
            FieldInfo.FieldType = "TEXTO"
            FieldInfo.isMandatory = True
            ' Text fields set an explicit Length of 30, 50 or 100 characters, depending on the
            ' field.
            FieldInfo.Length = 30
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.Documentation = "Direccion: Emitidas | Recibidas"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 3
            FieldInfo.TabIndex = 3
            FieldInfo.Coord_X = 5
            FieldInfo.Coord_Y = 55
            FieldInfo.Description = "Tipo de Comprobante"
            FieldInfo.FieldName = "CFDI_TIPO"
            FieldInfo.FieldType = "TEXTO"
            FieldInfo.isMandatory = True
            FieldInfo.Length = 30
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.Documentation = "Tipo de CFDI: Ingreso | Egreso | Pago"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 4
            FieldInfo.TabIndex = 4
            FieldInfo.Coord_X = 5
            FieldInfo.Coord_Y = 80
            FieldInfo.Description = "Regimen"
            FieldInfo.FieldName = "REGIMEN"
            FieldInfo.FieldType = "TEXTO"
            FieldInfo.isMandatory = True
            FieldInfo.Length = 100
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            ' Documentation lists the expected values for the user. The template stores them only
            ' as text and does not restrict the field to them.
            FieldInfo.Documentation = "Regimen Fiscal: Todos | Sin regimen CFDI v 3.3 | General de Ley Personas Morales"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 5
            FieldInfo.TabIndex = 5
            FieldInfo.Coord_X = 5
            FieldInfo.Coord_Y = 105
            FieldInfo.Description = "Método de Pago"
            FieldInfo.FieldName = "METODO_DE_PAGO"
            FieldInfo.FieldType = "TEXTO"
            ' First optional field. Fields 1 to 4 and 7 to 10 are mandatory; every other field in
            ' this list is not.
            FieldInfo.isMandatory = False
            FieldInfo.Length = 100
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.Documentation = "Método de Pago: Pago en parcialidades (PPD) | Pago en una sola exhibición (PUE) | Sin método de pago ('')"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 6
            FieldInfo.TabIndex = 6
            FieldInfo.Coord_X = 5
            FieldInfo.Coord_Y = 130
            FieldInfo.Description = "Con Leyenda Fiscal PODEBI"
            FieldInfo.FieldName = "CON_LEYENDA_FISCAL_PODEBI"
            FieldInfo.FieldType = "TEXTO"
            FieldInfo.isMandatory = False
            FieldInfo.Length = 30
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.Documentation = "Con leyenda fiscal: Si | No"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 7
            FieldInfo.TabIndex = 7
            FieldInfo.Coord_X = 5
            FieldInfo.Coord_Y = 155
            FieldInfo.Description = "Periodo"
            FieldInfo.FieldName = "PERIODO"
            FieldInfo.FieldType = "TEXTO"
            FieldInfo.isMandatory = True
            FieldInfo.Length = 50
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.Documentation = "Mes Textual: Enero | Febrero | ..."
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 8
            FieldInfo.TabIndex = 8
            FieldInfo.Coord_X = 5
            FieldInfo.Coord_Y = 180
            FieldInfo.Description = "Canceladas"
            FieldInfo.FieldName = "CANCELADAS"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = True
            ' Together with isMandatory, a default of 0 gives the three count fields a value even
            ' when nothing is entered.
            FieldInfo.DefaultValue = 0
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            ' The letter is the name by which this field's value appears in another field's
            ' Formula; "A" is used by CFDI_TOTAL.
            FieldInfo.Letter = "A"
            FieldInfo.DisplayFormat = "n0"
            FieldInfo.Documentation = "Cantidad CFDI's de canceladas del mes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 9
            FieldInfo.TabIndex = 9
            FieldInfo.Coord_X = 5
            FieldInfo.Coord_Y = 205
            FieldInfo.Description = "Vigentes"
            FieldInfo.FieldName = "VIGENTES"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = True
            FieldInfo.DefaultValue = 0
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            ' Letter "B" is the second operand of CFDI_TOTAL's formula. CANCELADAS and VIGENTES
            ' are the only fields given a letter.
            FieldInfo.Letter = "B"
            FieldInfo.DisplayFormat = "n0"
            FieldInfo.Documentation = "Cantidad CFDI's de vigentes del mes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 10
            FieldInfo.TabIndex = 10
            FieldInfo.Coord_X = 5
            FieldInfo.Coord_Y = 230
            FieldInfo.Description = "Total de CFDI's"
            FieldInfo.FieldName = "CFDI_TOTAL"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = True
            FieldInfo.DefaultValue = 0
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            ' CFDI_TOTAL is the only field with a Formula. For example, 3 cancelled plus 10
            ' current gives 13. Renaming a Letter above without updating this string breaks the
            ' link.
            FieldInfo.Formula = "A + B"
            FieldInfo.DisplayFormat = "n0"
            FieldInfo.Documentation = "Cantidad total de CFDI's del mes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 11
            FieldInfo.TabIndex = 11
            FieldInfo.Coord_X = 5
            FieldInfo.Coord_Y = 255
            FieldInfo.Description = "Subtotal"
            FieldInfo.FieldName = "SUBTOTAL"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            ' "c2" is the .NET standard currency format with two decimals. It is used for all the
            ' monetary fields from here on.
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Solo aplica cuando es Tipo de Comprobante Ingreso o Egreso y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 12
            FieldInfo.TabIndex = 12
            FieldInfo.Coord_X = 5
            FieldInfo.Coord_Y = 280
            FieldInfo.Description = "Descuento"
            FieldInfo.FieldName = "DESCUENTO"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Solo aplica cuando es Tipo de Comprobante Ingreso o Egreso y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 13
            FieldInfo.TabIndex = 13
            FieldInfo.Coord_X = 5
            FieldInfo.Coord_Y = 305
            FieldInfo.Description = "Subtotal - Descuento"
            FieldInfo.FieldName = "SUBTOTAL_NETO"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Solo aplica cuando es Tipo de Comprobante Ingreso o Egreso y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 14
            FieldInfo.TabIndex = 14
            FieldInfo.Coord_X = 5
            FieldInfo.Coord_Y = 330
            FieldInfo.Description = "Total"
            FieldInfo.FieldName = "TOTAL"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Solo aplica cuando es Tipo de Comprobante Ingreso o Egreso y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 15
            FieldInfo.TabIndex = 15
            FieldInfo.Coord_X = 5
            FieldInfo.Coord_Y = 355
            FieldInfo.Description = "Ingresos cobrados sin impuestos"
            FieldInfo.FieldName = "INGRESOS_COBRADOS_SIN_IMPUESTOS"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Solo aplica cuando es Tipo de Comprobante Pago y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            ' Numbered 32 although it is placed in column one right after field 15. The two Pago
            ' amount fields were added after the tax columns had taken 16 to 31.
            FieldInfo.BaseField = 32
            FieldInfo.TabIndex = 32
            FieldInfo.Coord_X = 5
            FieldInfo.Coord_Y = 380
            FieldInfo.Description = "Importe pagado sin impuestos"
            FieldInfo.FieldName = "IMPORTE_PAGADO_SIN_IMPUESTOS"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Solo aplica cuando es Tipo de Comprobante Pago y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 33
            FieldInfo.TabIndex = 33
            FieldInfo.Coord_X = 5
            FieldInfo.Coord_Y = 405
            FieldInfo.Description = "Importe Pagado"
            FieldInfo.FieldName = "IMPORTE_PAGADO"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Solo aplica cuando es Tipo de Comprobante Pago y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 16
            FieldInfo.TabIndex = 16
            ' Start of the second column at X 350: the four withheld-tax fields, 16 to 19, at Y 5
            ' to 80.
            FieldInfo.Coord_X = 350
            FieldInfo.Coord_Y = 5
            FieldInfo.Description = "Impuestos retenidos ISR"
            FieldInfo.FieldName = "RET_ISR"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Impuesto y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 17
            FieldInfo.TabIndex = 17
            FieldInfo.Coord_X = 350
            FieldInfo.Coord_Y = 30
            FieldInfo.Description = "Impuestos retenidos IVA"
            FieldInfo.FieldName = "RET_IVA"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Impuesto y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 18
            FieldInfo.TabIndex = 18
            FieldInfo.Coord_X = 350
            FieldInfo.Coord_Y = 55
            FieldInfo.Description = "Impuestos retenidos IEPS"
            FieldInfo.FieldName = "RET_IEPS"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Impuesto y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 19
            FieldInfo.TabIndex = 19
            FieldInfo.Coord_X = 350
            FieldInfo.Coord_Y = 80
            FieldInfo.Description = "Total impuestos retenidos"
            FieldInfo.FieldName = "RET_TOTAL"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Impuesto y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 20
            FieldInfo.TabIndex = 20
            ' Start of the third column at X 695: the twelve transferred-tax fields, 20 to 31, at
            ' Y 5 to 280.
            FieldInfo.Coord_X = 695
            FieldInfo.Coord_Y = 5
            FieldInfo.Description = "Impuestos trasladados IVA base PODEBI"
            FieldInfo.FieldName = "TRAS_IVA_BASE_PODEBI"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Impuesto y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 21
            FieldInfo.TabIndex = 21
            FieldInfo.Coord_X = 695
            FieldInfo.Coord_Y = 30
            FieldInfo.Description = "Impuestos trasladados IVA base no objeto"
            FieldInfo.FieldName = "TRAS_IVA_BASE_NO_OBJETO"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Impuesto y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 22
            FieldInfo.TabIndex = 22
            FieldInfo.Coord_X = 695
            FieldInfo.Coord_Y = 55
            FieldInfo.Description = "Impuestos trasladados IVA base exento"
            FieldInfo.FieldName = "TRAS_IVA_BASE_EXENTO"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Impuesto y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 23
            FieldInfo.TabIndex = 23
            FieldInfo.Coord_X = 695
            FieldInfo.Coord_Y = 80
            FieldInfo.Description = "Impuestos trasladados IVA base 0%"
            FieldInfo.FieldName = "TRAS_IVA_BASE_0"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Impuesto y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 24
            FieldInfo.TabIndex = 24
            FieldInfo.Coord_X = 695
            FieldInfo.Coord_Y = 105
            FieldInfo.Description = "Impuestos trasladados IVA base 8%"
            FieldInfo.FieldName = "TRAS_IVA_BASE_8"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Impuesto y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 25
            FieldInfo.TabIndex = 25
            FieldInfo.Coord_X = 695
            FieldInfo.Coord_Y = 130
            FieldInfo.Description = "Impuestos trasladados IVA base 16%"
            FieldInfo.FieldName = "TRAS_IVA_BASE_16"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Impuesto y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 26
            FieldInfo.TabIndex = 26
            FieldInfo.Coord_X = 695
            FieldInfo.Coord_Y = 155
            FieldInfo.Description = "Impuestos trasladados IVA impuesto 8%"
            FieldInfo.FieldName = "TRAS_IVA_IMPUESTO_8"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Impuesto y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 27
            FieldInfo.TabIndex = 27
            FieldInfo.Coord_X = 695
            FieldInfo.Coord_Y = 180
            FieldInfo.Description = "Impuestos trasladados IVA impuesto 16%"
            FieldInfo.FieldName = "TRAS_IVA_IMPUESTO_16"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Impuesto y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 28
            FieldInfo.TabIndex = 28
            FieldInfo.Coord_X = 695
            FieldInfo.Coord_Y = 205
            FieldInfo.Description = "Impuestos trasladados IVA"
            FieldInfo.FieldName = "TRAS_IVA"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            ' The Documentation describes this field as the sum of the 8% and 16% tax amounts. No
            ' Formula or Letter is set, so the template does not compute it.
            FieldInfo.Documentation = "Impuesto (imp iva 8% + imp iva 16%) y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 29
            FieldInfo.TabIndex = 29
            FieldInfo.Coord_X = 695
            FieldInfo.Coord_Y = 230
            FieldInfo.Description = "Impuestos trasladados IEPS base"
            FieldInfo.FieldName = "TRAS_IEPS_BASE"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Impuesto y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 30
            FieldInfo.TabIndex = 30
            FieldInfo.Coord_X = 695
            FieldInfo.Coord_Y = 255
            FieldInfo.Description = "Impuestos trasladados IEPS impuesto"
            FieldInfo.FieldName = "TRAS_IEPS_IMPUESTO"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            FieldInfo.Documentation = "Impuesto y de solo vigentes"
            Collection.Add(FieldInfo)

            FieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            FieldInfo.BaseField = 31
            FieldInfo.TabIndex = 31
            FieldInfo.Coord_X = 695
            FieldInfo.Coord_Y = 280
            FieldInfo.Description = "Total impuestos trasladados"
            FieldInfo.FieldName = "TRAS_TOTAL"
            FieldInfo.FieldType = "NUMERO"
            FieldInfo.isMandatory = False
            FieldInfo.SectionType = "E"
            FieldInfo.Unique = False
            FieldInfo.Width = 150
            FieldInfo.DisplayFormat = "c2"
            ' Also documented as a total, yet it has no Formula either. Only CFDI_TOTAL is
            ' calculated by the template itself.
            FieldInfo.Documentation = "Impuesto total trasladado (Impuesto IEPS + Impuesto IVA) y de solo vigentes"
            Collection.Add(FieldInfo)

            ' The caller receives the collection in Add order, which differs from numbering order
            ' for fields 16 to 33.
            Return Collection
        End Function
#End Region

    End Class
End Namespace
