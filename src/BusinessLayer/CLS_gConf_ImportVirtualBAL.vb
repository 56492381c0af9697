' Delegates CRUD, lookups and detail-row operations for virtual-book import configurations to a
' data-access object. GetEntityObject and Save additionally log failures to the console and
' rethrow with a class and method prefix. The book template is defined as comma-separated
' descriptor strings, which GetTemplateFieldCollection parses into field definitions with computed
' positions. GetBookStructure combines that template with the header and detail table names
' reported by the data layer.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer

Namespace BusinessLayer
Public Class CLS_gConf_ImportVirtualBAL
  Public Const BookName As String = "gConf_ImportVirtual"

  ''' <summary>
  ''' Created in the constructor. Every public method forwards to it.
  ''' </summary>
  Private gConf_ImportVirtualDAL As CLS_gConf_ImportVirtualDAL

#Region "Propiedades"
  Public Property ConnectionString() As String
    Get
      Return Me.gConf_ImportVirtualDAL.ConnectionString
    End Get
    Set(ByVal value As String)
      Me.gConf_ImportVirtualDAL.ConnectionString = value
    End Set
  End Property

#End Region

  ''' <summary>
  ''' Becomes the template version in GetBookStructure.
  ''' </summary>
  Public Const TemplateVersion As String = "4.4.7.1"

  Public Sub New()
    Me.gConf_ImportVirtualDAL = New CLS_gConf_ImportVirtualDAL
  End Sub

  Public Function GetEntityObject(ByVal Id As Integer) As CLS_gConf_ImportVirtualInfo
    Try
      Return Me.gConf_ImportVirtualDAL.GetEntityObject(Id)
    Catch ex As Exception
      Dim sMessage As String = "CLS_gConf_ImportVirtualBAL.GetEntityObject : " & ex.Message
      Console.WriteLine(sMessage)
      ' The new exception carries only the prefixed message. The original exception is not
      ' attached as inner.
      Throw New Exception(sMessage)
    End Try
  End Function

  ''' <summary>
  ''' Id 0 marks a new record, which is inserted, and Insert's result is returned. Any other Id is
  ''' updated and returned unchanged. For example, Id 7 updates and returns 7.
  ''' </summary>
  Public Function Save(ByVal gConf_ImportVirtualInfo As CLS_gConf_ImportVirtualInfo) As Integer
    Dim iRowsAffected As Integer = 0
    Try
      If Not gConf_ImportVirtualInfo Is Nothing Then
        With gConf_ImportVirtualInfo

          If gConf_ImportVirtualInfo.Id = 0 Then
            iRowsAffected = Me.gConf_ImportVirtualDAL.Insert(gConf_ImportVirtualInfo)
          Else
            Me.gConf_ImportVirtualDAL.Update(gConf_ImportVirtualInfo)
            iRowsAffected = .Id
          End If
        End With

        Return iRowsAffected
      Else
        ' This is caught by the Catch below, so callers see it prefixed with
        ' "CLS_gConf_ImportVirtualBAL.Save: ".
        Throw New Exception("No recibí el parámetro correcto para guardar los datos.")
      End If
    Catch ex As Exception
      Dim sMessage As String = "CLS_gConf_ImportVirtualBAL.Save: " & ex.Message
      Console.WriteLine(sMessage)
      Throw New Exception(sMessage)
    End Try
  End Function

  Public Function Delete(ByVal Id As Integer) As Integer
    Return Me.gConf_ImportVirtualDAL.Delete(Id)
  End Function

#Region "BookVirtual"
  Public Function GetSimpleHelpTable() As DataTable
    Return Me.gConf_ImportVirtualDAL.GetSimpleHelpTable
  End Function

  ''' <summary>
  ''' Forwards the origin book Id together with the configuration Id to the data layer.
  ''' </summary>
  Public Function GetBookOrigenDB(BookID_Origen As Integer, ID_Conf As Integer) As DataTable
    Return Me.gConf_ImportVirtualDAL.GetBookOrigenDB(BookID_Origen, ID_Conf)
  End Function

  Public Function ValidarNombreExistente(ProcedureName As String) As Boolean
    Return Me.gConf_ImportVirtualDAL.ValidarNombreExistente(ProcedureName)
  End Function

  Public Function InsertUpdategMaestra(BookID_Origen As Integer, ID_Conf As Integer, BookidDestino As Integer) As Boolean
    Return Me.gConf_ImportVirtualDAL.InsertUpdategMaestra(BookID_Origen, ID_Conf, BookidDestino)
  End Function
#End Region

#Region "gConf_ImportVirtualDetails"

  Public Function GetEntityObjectDETTable(Id As Integer) As DataTable
    Return Me.gConf_ImportVirtualDAL.GetEntityObjectDETTable(Id)
  End Function

  Public Function GetEntityObjectDET(Row As DataRow) As CLS_gConf_ImportVirtualDETInfo
    Return Me.gConf_ImportVirtualDAL.GetEntityObjectDET(Row)
  End Function

  ''' <summary>
  ''' Detail rows are addressed by the header Id together with the detail Id.
  ''' </summary>
  Public Function DeleteDET(Id As Integer, IdDET As Integer) As Integer
    Return Me.gConf_ImportVirtualDAL.DeleteDET(Id, IdDET)
  End Function

  Public Function GetEntityObjectDET(Id As Integer, CampoOrigen As String) As CLS_gConf_ImportVirtualDETInfo
    Return Me.gConf_ImportVirtualDAL.GetEntityObjectDET(Id, CampoOrigen)
  End Function

#End Region

#Region "Template"
  ''' <summary>
  ''' Each descriptor holds seven comma-separated parts: name, description, type label, length, base
  ''' field, mandatory flag and section letter. Because it is split on commas, a description
  ''' containing a comma would shift every later part.
  ''' </summary>
  Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
    Dim data As New List(Of String)
    data.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "Destination_Book", "book en la cual se guardara la informacion", "Texto", "100", "0", "Si", "E"))
    data.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "Book_ID_Destino", "ID del Book Destino", "Numero", "0", "0", "Si", "E"))
    data.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "Origin_Book", "Book Virtual donde se conectara", "Texto", "100", "0", "Si", "E"))
    data.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "Book_ID_Origin", "ID del Book Virtual Origen", "Numero", "0", "0", "Si", "E"))
    data.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "Procedure_Name", "Nombre del Procedimiento", "Texto", "100", "0", "Si", "E"))
    data.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "Destination_Field", "Campo destino de la importacion", "Texto", "100", "0", "Si", "D"))
    data.Add(String.Format("{0},{1},{2},{3},{4},{5},{6}", "Origin_Field", "Campo origen de la importacion", "Texto", "100", "0", "Si", "D"))

    Dim _Template_Fields As New CLS_Template_Field_Collection

    ' Define Default Values
    Dim INIFAC As Double = 5
    ' Both counters advance before each field is built. For the seven descriptors, Coord_Y runs
    ' 25, 45 … 145 and TabIndex runs 5, 10 … 35.
    Dim ACUFAC As Double = 20
    Dim INIFAT As Double = 0
    Dim ACUFAT As Double = 5

    ' Loops Lines
    For Each linea As String In data
      Dim oBookFieldDefinition As New CLS_Template_Fields
      Dim fields() As String = linea.Split(CChar(","))

      ' Calulates coordenates
      INIFAC += ACUFAC
      INIFAT += ACUFAT
      With oBookFieldDefinition
        .Coord_X = 5
        .Coord_Y = CInt(INIFAC)
        .TabIndex = CInt(INIFAT)
        .Hide = False
        ' Mandatory only when the sixth part is exactly "Si".
        .isMandatory = fields(5) = "Si"
        .FieldName = fields(0)
        .Description = fields(1)

        ' A type label outside these cases leaves FieldType at its default. "Numero" also clears
        ' Letter.
        Select Case fields(2)
          Case "Texto" : .FieldType = "TEXTO"
          Case "Clave" : .FieldType = "CLAVE"
          Case "Numero" : .FieldType = "NUMERO" : .Letter = ""
          Case "Fecha" : .FieldType = "FECHA"
          Case "Archivo" : .FieldType = "ARCHIVO"
          Case "SINO" : .FieldType = "SINO"
        End Select

        ' A "0" length or base field leaves the property at its default. Width is the length when
        ' over 112, otherwise 112: "100" gives 112, and "0" gives 112.
        If fields(3) <> "0" Then .Length = CInt(fields(3))
        If fields(4) <> "0" Then .BaseField = CInt(fields(4))
        .Width = If(CInt(fields(3)) > 112, CInt(fields(3)), 112)

        .Read_Only = False
        .DefaultValue = ""
        ' A section letter other than E or D leaves SectionType and ActualizaChecka untouched.
        If fields(6) = "E" Then
          .SectionType = "E"c
          .ActualizaChecka = True
        ElseIf fields(6) = "D" Then
          .SectionType = "D"c
          .ActualizaChecka = True
        End If
      End With
      _Template_Fields.Add(oBookFieldDefinition)
    Next

    Return _Template_Fields
  End Function

  ''' <summary>
  ''' Takes the header and detail table names from the data layer and records AssemblyName as the
  ''' module name. On failure it keeps the original exception as the inner exception.
  ''' </summary>
  Public Function GetBookStructure(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
    Dim result As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure = Nothing

    Try
      Dim BookInfo As New CoreFoundation.eBook.EntityObjects.CLS_BookInfo

      BookInfo.Description = "Book para configurar importacion desde Bookvirtual de Oracle o SQL Server"
      BookInfo.HeaderTableName = Me.gConf_ImportVirtualDAL.HeaderTableName
      BookInfo.DetailTableName = Me.gConf_ImportVirtualDAL.DetailTableName
      BookInfo.Name = BookName
      BookInfo.IsForModule = True
      BookInfo.ModuleName = AssemblyName

      Dim template As New CoreFoundation.eBook.BusinessLayer.CLS_Template
      template.Description = BookName
      template.Fields = Me.GetTemplateFieldCollection
      template.Version = TemplateVersion
      result = New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, BookInfo, "Book para el registro de la clase gConf_ImportVirtual", template)

    Catch ex As Exception
      Throw New Exception(String.Format("CLS_gConf_ImportVirtualBAL.GetBookStructure : {0}", ex.Message), ex)
    End Try
    Return result
  End Function
#End Region

End Class
End Namespace
