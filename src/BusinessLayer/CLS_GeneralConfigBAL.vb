' Manages the single general-configuration record. Reads go through the data-access object, inside
' the caller's transaction when one is set. If no stored record with a positive Id comes back, a
' default record is built, its three import folders are created under gSystemConfig.TempDirectory,
' and it is saved. Save decides between insert and update from whether the data layer reports the
' configuration table empty, not from the record's Id. GetTemplateFieldCollection and
' GetBookStructure describe the book layout, with hand-placed field definitions, and package them
' with the name and version constants.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer

Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports System.IO
Imports LORVAVEX.PROCNASA.DataAccess

Namespace BusinessLayer
Public Class CLS_GeneralConfigBAL
  ''' <summary>
  ''' m_BookName serves as both the book name and the template description in GetBookStructure, and
  ''' m_Version becomes the template version there.
  ''' </summary>
  Public Const m_BookDescription As String = ""
  Public Const m_Version As String = "4.1.7.3"
  Public Const m_BookName As String = "gGeneralConfig"

  ''' <summary>
  ''' Holds the data-access object that every read, write and delete in this class goes through. The
  ''' constructor creates it.
  ''' </summary>
  Private m_GeneralConfigBAL As CLS_GeneralConfigDAL

#Region "Propiedades"
  ''' <summary>
  ''' Holds no value of its own: it reads and writes the data-access object's ConnectionString, so
  ''' setting it after construction configures every later call.
  ''' </summary>
  Public Property ConnectionString() As String
    Get
      Return Me.m_GeneralConfigBAL.ConnectionString
    End Get
    Set(ByVal value As String)
      Me.m_GeneralConfigBAL.ConnectionString = value
    End Set
  End Property

  Private _Transaction As CLS_SqlCommandWithTransaction
  ''' <summary>
  ''' Establce o devuelve el valor correspondiente a la transacción de base de datos.
  ''' </summary>
  Public Property Transaction() As CLS_SqlCommandWithTransaction
    Get
      Return _Transaction
    End Get
    Set(ByVal value As CLS_SqlCommandWithTransaction)
      _Transaction = value
    End Set
  End Property
#End Region

  ''' <summary>
  ''' Creates the data-access object at once, so ConnectionString can be set right after
  ''' construction without a null reference.
  ''' </summary>
  Public Sub New()
    Me.m_GeneralConfigBAL = New CLS_GeneralConfigDAL
    Me.m_GeneralConfigBAL = New CLS_GeneralConfigDAL
  End Sub

#Region "--BASIC OPERATIONS"
  ''' <summary>
  ''' Obtiene los datos generales de configuración del sistema.
  ''' </summary>
  Public Function GetGeneralConfig() As CLS_GeneralConfigInfo
    ' Returns the stored configuration when one exists. Otherwise it returns freshly saved
    ' defaults, so callers always get a record unless an exception is thrown.
    Try
      ' Guard for a data-access object that has been cleared. A new instance is made before any
      ' read.
      If Me.m_GeneralConfigBAL Is Nothing Then Me.m_GeneralConfigBAL = New CLS_GeneralConfigDAL
      Dim _GeneralConfigInfo As CLS_GeneralConfigInfo

      If Me.Transaction Is Nothing Then
        'Sin transacción externa.
        _GeneralConfigInfo = Me.m_GeneralConfigBAL.GetEntityObjects
      Else
        ' Passing the caller's transaction makes the read see rows that transaction has written
        ' but not yet committed.
        _GeneralConfigInfo = Me.m_GeneralConfigBAL.GetEntityObjects(Me.Transaction)
      End If

      ' Id is the test for "a record exists". A Nothing result, or one with Id 0 or below, falls
      ' through to the defaults. For example, a read returning an object with Id 0 leads to
      ' FillDefaulDataBase, which also saves it.
      If Not _GeneralConfigInfo Is Nothing AndAlso _GeneralConfigInfo.Id > 0 Then
        Return _GeneralConfigInfo
      Else
        Dim _config As CLS_GeneralConfigInfo = FillDefaulDataBase()
        Return _config
      End If
    Catch ex As Exception
      ' Callers receive a plain Exception carrying only the original message. The original type
      ' and inner exception are not kept.
      Throw New Exception(ex.Message)
    End Try
  End Function

    ''' <summary>
    ''' Guarda en la base de datos el objeto general de configuración.
    ''' </summary>
    Public Function Save(ByVal GeneralConfigInfo As CLS_GeneralConfigInfo) As Integer
        ' Insert runs only when the data layer reports the configuration table empty, and its
        ' return value is passed back. Otherwise Update runs and the record's own Id is returned
        ' unchanged. For example, a record with Id 3 on a non-empty table is updated and the
        ' method returns 3.
        Try
            If Not GeneralConfigInfo Is Nothing Then
                If Me.m_GeneralConfigBAL.IsGeneralConfigEmpty Then
                    Return Me.m_GeneralConfigBAL.Insert(GeneralConfigInfo)
                Else
                    Me.m_GeneralConfigBAL.Update(GeneralConfigInfo)
                    Return GeneralConfigInfo.Id
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        ' Reached only when the argument is Nothing. In that case it returns 0, which
        ' GetGeneralConfig treats as "no record".
        Return 0
    End Function

  ''' <summary>
  ''' Plain delegation, with no transaction and no exception wrapping.
  ''' </summary>
  Public Function Delete(ByVal Id As Integer) As Integer
    Return Me.m_GeneralConfigBAL.Delete(Id)
  End Function
#End Region

#Region "--PRIVATE METHODS"
  ''' <summary>
  ''' Builds a configuration from hard-coded defaults, makes sure the import folders exist on disk,
  ''' persists the record and returns it with the Id that Save produced.
  ''' </summary>
  Public Function FillDefaulDataBase() As CLS_GeneralConfigInfo
    Try
      Dim _GeneralConfogInfo As CLS_GeneralConfigInfo = Me.m_GeneralConfigBAL.GetEntityObjects

      _GeneralConfogInfo = New CLS_GeneralConfigInfo

      ' Path.Combine joins the three parts. For example, a TempDirectory of C:\Temp gives
      ' C:\Temp\Importacion de xml\Errores.
      Dim ImportErrorPath As String = Path.Combine(gSystemConfig.TempDirectory, "Importacion de xml", "Errores")
      Dim ImportProcesedPath As String = Path.Combine(gSystemConfig.TempDirectory, "Importacion de xml", "Archivos procesados")
      Dim ImportXmlPath As String = Path.Combine(gSystemConfig.TempDirectory, "Importacion de xml", "Archivos xml")

      ' Directory.CreateDirectory also creates missing parent folders, so the shared "Importacion
      ' de xml" folder appears with the first call.
      If Not Directory.Exists(ImportErrorPath) Then Directory.CreateDirectory(ImportErrorPath)
      If Not Directory.Exists(ImportProcesedPath) Then Directory.CreateDirectory(ImportProcesedPath)
      If Not Directory.Exists(ImportXmlPath) Then Directory.CreateDirectory(ImportXmlPath)

      _GeneralConfogInfo.ImportErrorPath = ImportErrorPath
      _GeneralConfogInfo.ImportProcesedPath = ImportProcesedPath
      _GeneralConfogInfo.ImportXmlPath = ImportXmlPath
      ' Defaults are the fixed date-type text, all tax display flags off, import source 0, every
      ' auto-import flag on, the Espirit import off with an empty project id, and the SAT status
      ' check and fuel statement flags off.
      _GeneralConfogInfo.TipoFecha = "Fecha de Facturación"
      _GeneralConfogInfo.MostrarImpuestos = False
      _GeneralConfogInfo.MostrarImpuestosDet = False
      _GeneralConfogInfo.MostrarImpuestosSum = False

      _GeneralConfogInfo.ImportSource = 0
      _GeneralConfogInfo.AutoImportClient = True
      _GeneralConfogInfo.AutoImportSupplier = True
      _GeneralConfogInfo.AutoImportTrabajador = True
      _GeneralConfogInfo.AutoImportProducts = True
      _GeneralConfogInfo.AutoImportSupplierProducts = True
      _GeneralConfogInfo.AutoImportTrabajadorProducts = True

      _GeneralConfogInfo.ImportarEspirit = False
      _GeneralConfogInfo.IDProyEspirit = ""

      _GeneralConfogInfo.ValidarEstatusSAT = False
      _GeneralConfogInfo.EstadoDeCuentaCombustible = False

      ' The value Save returns becomes the Id of the returned defaults. With an empty table this
      ' is Insert's result, so a later GetGeneralConfig finds a positive Id and does not rebuild
      ' defaults.
      _GeneralConfogInfo.Id = Me.Save(_GeneralConfogInfo)

      Return _GeneralConfogInfo
    Catch ex As Exception
      ' Rethrows the same exception object. GetGeneralConfig then re-wraps it by message.
      Throw ex
    End Try
  End Function
#End Region

  ''' <summary>
  ''' Builds the book's field definitions one by one, all at column 5 with width 112 and section
  ''' type "E". Field types are TEXTO for text and paths, CLAVE for the two account keys, SINO for
  ''' yes/no flags and NUMERO for numeric choices. Length is 255 for the paths and the export name
  ''' format and 50 for the others.
  ''' </summary>
  Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
    Try
      Dim _Template_Fields As New CLS_Template_Field_Collection
      Dim _Template_Field As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        ' Most fields are spaced 20 units apart vertically, starting at 5 (5, 25, 45, and so on up
        ' to 305).
        .Coord_X = 5
        .Coord_Y = 5
        .Description = "ImportErrorPath"
        .FieldName = "ImportErrorPath"
        .FieldType = "TEXTO"
        .Hide = False
        .Length = 255
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 1
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        .Coord_Y = 25
        .Description = "ProcesedPath"
        .FieldName = "ProcesedPath"
        .FieldType = "TEXTO"
        .Hide = False
        .Length = 255
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 2
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        .Coord_Y = 45
        .Description = "ImportXmlPath"
        .FieldName = "ImportXmlPath"
        .FieldType = "TEXTO"
        .Hide = False
        .Length = 255
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 3
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        .Coord_Y = 65
        .Description = "Cuenta Iva X Pagar"
        ' FieldName is the identifier and Description is the label text, so the two can differ, as
        ' they do here.
        .FieldName = "CtaIvaXPagar"
        .FieldType = "CLAVE"
        .Hide = False
        .Length = 50
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 20
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        .Coord_Y = 85
        .Description = "Cuenta Iva X Cobrar"
        .FieldName = "CtaIvaXCobrar"
        .FieldType = "CLAVE"
        .Hide = False
        .Length = 50
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 25
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        .Coord_Y = 105
        .Description = "TipoFecha"
        .FieldName = "TipoFecha"
        .FieldType = "TEXTO"
        .Hide = False
        .Length = 50
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 25
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        .Coord_Y = 125
        .Description = "MostrarImpuestos"
        .FieldName = "MostrarImpuestos"
        .FieldType = "SINO"
        .Hide = False
        .Length = 50
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 25
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        .Coord_Y = 145
        .Description = "MostrarImpuestosSum"
        .FieldName = "MostrarImpuestosSum"
        .FieldType = "SINO"
        .Hide = False
        .Length = 50
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 25
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        .Coord_Y = 165
        .Description = "MostrarImpuestosDet"
        .FieldName = "MostrarImpuestosDet"
        .FieldType = "SINO"
        .Hide = False
        .Length = 50
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 25
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        .Coord_Y = 185
        .Description = "Origen de importación."
        .FieldName = "ImportSource"
        .FieldType = "NUMERO"
        .Hide = False
        .Length = 50
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 25
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        .Coord_Y = 205
        .Description = "importClient"
        .FieldName = "importClient"
        .FieldType = "SINO"
        .Hide = False
        .Length = 50
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 25
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        .Coord_Y = 225
        .Description = "importSupplier"
        .FieldName = "importSupplier"
        .FieldType = "SINO"
        .Hide = False
        .Length = 50
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 25
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        .Coord_Y = 245
        .Description = "importTrabajador"
        .FieldName = "importTrabajador"
        .FieldType = "SINO"
        .Hide = False
        .Length = 50
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 25
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        .Coord_Y = 265
        .Description = "importProduct"
        .FieldName = "importProduct"
        .FieldType = "SINO"
        .Hide = False
        .Length = 50
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 25
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        .Coord_Y = 285
        .Description = "importSupplierProduct"
        .FieldName = "importSupplierProduct"
        .FieldType = "SINO"
        .Hide = False
        .Length = 50
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 25
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        .Coord_Y = 305
        .Description = "importTrabajadorProduct"
        .FieldName = "importTrabajadorProduct"
        .FieldType = "SINO"
        .Hide = False
        .Length = 50
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 25
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        ' These two Espirit fields sit at 430 and 450. That places them below the fields added
        ' after them, which run from 325 to 410.
        .Coord_Y = 430
        .Description = "ImportarEspirit"
        .FieldName = "ImportarEspirit"
        .FieldType = "SINO"
        .Hide = False
        .Length = 50
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 25
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        .Coord_Y = 450
        .Description = "IDProyEspirit"
        .FieldName = "IDProyEspirit"
        .FieldType = "TEXTO"
        .Hide = False
        .Length = 50
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 25
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        .Coord_Y = 325
        .Description = "ExportNameFormat"
        .FieldName = "ExportNameFormat"
        .FieldType = "TEXTO"
        .Hide = False
        .Length = 255
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 1
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        .Coord_Y = 350
        .Description = "ValidarEstatusSAT"
        .FieldName = "ValidarEstatusSAT"
        .FieldType = "SINO"
        .Hide = False
        .Length = 50
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 25
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        .Coord_Y = 370
        ' This field and the two after it set neither Hide nor Length, so those keep whatever
        ' CLS_Template_Fields starts with.
        .Description = "Layout a usar"
        .FieldName = "LayoutToUse"
        .FieldType = "NUMERO"
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 30
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

      _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
      With _Template_Field
        .Coord_X = 5
        .Coord_Y = 390
        .Description = "TipoMigracion"
        .FieldName = "TipoMigracion"
        .FieldType = "NUMERO"
        .Letter = ""
        .Read_Only = False
        .SectionType = "E"
        .TabIndex = 35
        .Width = 112
      End With
      _Template_Fields.Add(_Template_Field)

        _Template_Field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
        With _Template_Field
            .Coord_X = 5
            .Coord_Y = 410
            .Description = "EstadoDeCuentaCombustible"
            .FieldName = "EstadoDeCuentaCombustible"
            .FieldType = "NUMERO"
            .Letter = ""
            .Read_Only = False
            .SectionType = "E"
            .TabIndex = 40
            .Width = 112
        End With
        _Template_Fields.Add(_Template_Field)

        Return _Template_Fields
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Wraps m_BookName, the module flag and the field collection from GetTemplateFieldCollection
  ''' into a book structure for the given assembly.
  ''' </summary>
  Public Function GetBookStructure(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
    Dim result As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure = Nothing

    Try
      Dim BookInfo As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo

      BookInfo.Description = "Tabla de configuración general"
      BookInfo.IsForModule = True
      BookInfo.Name = m_BookName

      Dim template As New CoreFoundation.eBook.BusinessLayer.CLS_Template
      template.Description = m_BookName
      template.Fields = Me.GetTemplateFieldCollection
      template.Version = m_Version
      result = New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, BookInfo, "Tabla de configuración general", template)

    Catch ex As Exception
      ' Unlike the other methods, this keeps the original exception as the inner exception and
      ' prefixes the method name.
      Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
    End Try
    ' On a normal return the result is never Nothing, because any failure before the constructor
    ' call leaves through the Throw above.
    Return result
  End Function

End Class
End Namespace
