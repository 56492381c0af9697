' Exposes the ACuentaTerceros book to callers: it passes record reads and saves to a data-access
' object created in the constructor, and it describes the book's capture template. The connection
' string is not stored here; it is read from and written to that data-access object. Save chooses
' between updating and inserting based on the record's Id. GetBookStructure combines the book
' description, the version constant and the field layout built by GetTemplateFieldCollection into
' one book structure.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace BusinessLayer
    Public Class CLS_ACuentaTercerosBAL

        Public Const m_BookDescription As String = ""
        Public Const m_Version As String = "1.0.0.1"
        Public Const m_BookName As String = "ACuentaTerceros"

        ''' <summary>
        ''' Every member here uses this object, so it must exist before any other call; the
        ''' constructor creates it, and because the field is public, replacing it also changes where
        ''' ConnectionString reads and writes go.
        ''' </summary>
        Public m_ACuentaTercerosDAL As CLS_ACuentaTercerosDAL

        ''' <summary>
        ''' Propiedad que indica la cadena de la conexión a la BD.
        ''' </summary>
        ''' <value>String.</value>
        ''' <returns>La cadena de conexión.</returns>
        Public Property ConnectionString() As String
            Get
                ' The connection string is kept only in the data-access object, so getting or
                ' setting it here takes effect on that object at once.
                Return m_ACuentaTercerosDAL.ConnectionString
            End Get
            Set(ByVal value As String)
                m_ACuentaTercerosDAL.ConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' Constructor de la clase CLS_ACuentaTercerosBAL.
        ''' </summary>
        Public Sub New(Optional ByVal ConnectionString As String = "")
            ' The optional argument is passed through as given, including the empty default.
            m_ACuentaTercerosDAL = New CLS_ACuentaTercerosDAL(ConnectionString)
        End Sub

        ''' <summary>
        ''' Obtiene un objeto CLS_ACuentaTercerosInfo a partir de un DataRow.
        ''' </summary>
        ''' <param name="Row">DataRow.</param>
        ''' <returns>CLS_ACuentaTercerosInfo.</returns>
        Public Function GetEntityObjects(ByVal Row As DataRow) As CLS_ACuentaTercerosInfo
            Try
                ' Errors are rethrown as a new exception that carries only the original message.
                Return m_ACuentaTercerosDAL.GetEntityObjects(Row)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Recupera los objetos del tipo CLS_ACuentaTercerosInfo por MaestraId.
        ''' </summary>
        Public Function GetEntityObjects(ByVal MaestraId As Integer) As List(Of CLS_ACuentaTercerosInfo)
            Try
                Return m_ACuentaTercerosDAL.GetEntityObjects(MaestraId)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Obtiene una lista de objetos del tipo CLS_ACuentaTercerosInfo.
        ''' </summary>
        ''' <returns>List(Of CLS_ACuentaTercerosInfo).</returns>
        Public Function GetEntityObjects() As List(Of CLS_ACuentaTercerosInfo)
            Try
                Return m_ACuentaTercerosDAL.GetEntityObjects()
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Permite guardar un registro del objeto CLS_ACuentaTercerosInfo en la base de datos.
        ''' </summary>
        ''' <param name="ACuentaTercerosInfo">CLS_ACuentaTercerosInfo</param>
        Public Function Save(ByVal ACuentaTercerosInfo As CLS_ACuentaTercerosInfo) As Integer
            Try
                ' With Nothing, Exit Try leaves before Save is assigned, so the function returns
                ' the Integer default of 0 and touches nothing.
                If ACuentaTercerosInfo Is Nothing Then
                    Exit Try
                End If
                ' A positive Id marks an existing record: it is updated and its own Id is
                ' returned, so Id 7 returns 7. An Id of 0 or less inserts, and the result is
                ' whatever Insert returns.
                If ACuentaTercerosInfo.Id > 0 Then
                    Call m_ACuentaTercerosDAL.Update(ACuentaTercerosInfo)
                    Save = ACuentaTercerosInfo.Id
                Else : Save = m_ACuentaTercerosDAL.Insert(ACuentaTercerosInfo)
                    Return Save
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Function


        Public Overridable Function GetTemplateFieldCollection() As CLS_Template_Field_Collection

            Dim arrTemplate_db As New List(Of String)

            ' Each entry is a comma-separated record read by position: name, description, type,
            ' length, base field, section, hide flag and mandatory flag. False becomes the text
            ' "False". A comma inside a description would shift every later position.
            arrTemplate_db.Add($"{"MaestraId"},{"gMaestraId"},{"Numero"},{"0"},{"0"},{"E"},{False},{False}")
            arrTemplate_db.Add($"{"NombreACuentaTerceros"},{"Nombre A Cuenta Terceros"},{"Texto"},{"50"},{"0"},{"E"},{False},{False}")
            arrTemplate_db.Add($"{"RfcACuentaTerceros"},{"Rfc A Cuenta Terceros"},{"Texto"},{"50"},{"0"},{"E"},{False},{False}")
            arrTemplate_db.Add($"{"RegimenFiscalACuentaTerceros"},{"Regimen Fiscal A Cuenta Terceros"},{"Texto"},{"50"},{"0"},{"E"},{False},{False}")
            arrTemplate_db.Add($"{"DomicilioFiscalACuentaTerceros"},{"Domicilio Fiscal A Cuenta Terceros"},{"Texto"},{"50"},{"0"},{"E"},{False},{False}")

            Dim fields As New CLS_Template_Field_Collection

            ' Both counters grow before use. The first field therefore sits at Y 25 with tab index
            ' 5, and the fifth sits at Y 105 with tab index 25, all at X 5.
            Dim yCoord As Double = 5
            Dim yincrement As Double = 20
            Dim currenTabIndex As Double = 0
            Dim tabIndexIncrement As Double = 5

            For Each fld In arrTemplate_db

                Dim _field As New CLS_Template_Fields
                Dim fields_db As String() = fld.Split(",")

                yCoord += yincrement
                currenTabIndex += tabIndexIncrement
                _field.Coord_X = 5
                _field.Coord_Y = yCoord
                _field.TabIndex = currenTabIndex
                ' These receive the text "True" or "False" and depend on implicit conversion to
                ' the property types.
                _field.Hide = fields_db(6)
                _field.isMandatory = fields_db(7)

                _field.FieldName = fields_db(0)
                _field.Description = fields_db(1)
                ' A type name outside these cases leaves FieldType unset. Only "Numero" also
                ' clears Letter.
                Select Case fields_db(2)
                    Case "Texto"
                        _field.FieldType = "TEXTO"

                    Case "Clave"
                        _field.FieldType = "CLAVE"

                    Case "Numero"
                        _field.FieldType = "NUMERO"
                        _field.Letter = ""

                    Case "Fecha"
                        _field.FieldType = "FECHA"

                    Case "Archivo"
                        _field.FieldType = "ARCHIVO"

                    Case "SINO"
                        _field.FieldType = "SINO"

                End Select

                ' "0" means not given, so MaestraId keeps the default Length while the text fields
                ' get 50. BaseField follows the same rule.
                If fields_db(3) <> "0" Then
                    _field.Length = CInt(fields_db(3))
                End If

                If fields_db(4) <> "0" Then
                    _field.BaseField = CInt(fields_db(4))
                End If
                _field.Width = 112
                _field.Read_Only = False
                _field.DefaultValue = ""

                ' A section code other than E or D leaves both SectionType and ActualizaChecka at
                ' their defaults.
                If fields_db(5) = "E" Then
                    _field.SectionType = "E"
                    _field.ActualizaChecka = True
                ElseIf fields_db(5) = "D" Then
                    _field.SectionType = "D"
                    _field.ActualizaChecka = True
                End If

                fields.Add(_field)
            Next

            Return fields

        End Function

        Public Overridable Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Dim ret As CLS_BookStructure = Nothing
            Try
                Dim Book As New CLS_BookInfo
                Book.Description = "Tabla A cuenta terceros"
                Book.IsForModule = True
                Book.Name = m_BookName

                Dim Template_Db As New CLS_Template
                Template_Db.Description = m_BookName
                ' Fields are built fresh on each call through the overridable method, so a
                ' subclass's layout flows into the template.
                Template_Db.Fields = GetTemplateFieldCollection()
                Template_Db.Version = m_Version

                ret = New CLS_BookStructure(AssemblyName, Book, "Tabla A cuenta Terceros", Template_Db)

            Catch ex As Exception
                ' Failures are wrapped with the method name as a prefix, and the original is kept
                ' as the inner exception.
                Throw New Exception($"GetBookStructure: {ex.Message}", ex)
            End Try
            Return ret
        End Function

    End Class
End Namespace
