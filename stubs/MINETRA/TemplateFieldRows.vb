' Stands in for the host's eBook template-field rows (MINETRA CoreFoundation eBOOK DataLayer): rows of dbDOC_GRL01 and dbDOC_NUM03, and the provider kinds of dbCONF_TRANSFVIRTUAL.
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

    ''' <summary>What the field rows share. Stored: Nombre, Cve_Doc (or Plantilla), Documentacion, Tipo_Sec, Idx_Tab (orden); the screen layout stays in memory.</summary>
    Public MustInherit Class CLS_DocFieldRow
        Public Property Nombre As String
        Public Property Cve_Doc As Integer
        Public Property Plantilla As Integer
        Public Property Documentacion As String
        Public Property Tipo_Sec As String
        Public Property Idx_Tab As Integer
        Public Property Coord_X As Integer
        Public Property Coord_Y As Integer
        Public Property Width As Integer
        Public Property Cmp_Binding As String
        Public Property CmpBase As String
        Public Property Llave As String
        Public Property Oculto As String
        Public Property Tab_Bng As Integer
        Public Property Nom_Col As String
        Public Property ActualizaChecka As String

        ''' <summary>The rows of Table matching the example's Nombre (any case) and Cve_Doc, where set.</summary>
        Protected Shared Function Find(Of T As {CLS_DocFieldRow, New})(Table As String, Example As CLS_DocFieldRow, Load As Action(Of T, DataRow)) As T()
            Dim sWhere As String = "true", aArgs As New List(Of Object)
            If Not String.IsNullOrEmpty(Example.Nombre) Then sWhere &= " AND nombre = @p" & aArgs.Count : aArgs.Add(Example.Nombre)
            If Example.Cve_Doc > 0 Then sWhere &= " AND cve_doc = @p" & aArgs.Count : aArgs.Add(Example.Cve_Doc)
            Dim dt As DataTable = Use(Nothing, Nothing, Function(cn, tr) Fill(Cmd(cn, tr, "SELECT * FROM " & Table & " WHERE " & sWhere & " ORDER BY id", aArgs.ToArray)))
            Return dt.Rows.Cast(Of DataRow).Select(Function(r)
                Dim o As New T With {.Nombre = r("nombre").ToString, .Cve_Doc = CInt(r("cve_doc")), .Plantilla = CInt(r("cve_doc")), .Documentacion = r("documentacion").ToString,
                    .Tipo_Sec = r("tipo_sec").ToString, .Idx_Tab = CInt(r("orden")), .Nom_Col = r("nombre").ToString}
                Load(o, r)
                Return o
            End Function).ToArray
        End Function

        ''' <summary>Inserts the row into Table; returns its new id.</summary>
        Protected Function Save(Table As String, Descripcion As String, Tipo As String, Longitud As Integer, Letra As String) As Integer
            Return CInt(Use(Nothing, Nothing, Function(cn, tr) Cmd(cn, tr, "INSERT INTO " & Table & " (cve_doc, nombre, descripcion, documentacion, tipo, longitud, tipo_sec, letra, orden) " &
                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8) RETURNING id", If(Cve_Doc > 0, Cve_Doc, Plantilla), Nombre, Descripcion, Documentacion, Tipo, Longitud, UCase(Tipo_Sec), Letra, Idx_Tab).ExecuteScalar()))
        End Function
    End Class

    ''' <summary>A text, date (F_Obs "1") or yes/no (F_Obs "3") field of a template (dbDOC_GRL01); Dato_Gen is its description.</summary>
    Public Class CLS_DOC_GRL01
        Inherits CLS_DocFieldRow
        Public Property Id_Dato01 As Integer
        Public Property Dato_Gen As String
        Public Property Longitud As Integer
        Public Property F_Obs As String
        Public Property O_Dato As String
        Public Property C_Dato As Integer
        Public Property Rel_Def As String

        Public Shared Function SimpleHelp_FindBy(Example As CLS_DOC_GRL01) As CLS_DOC_GRL01()
            Return Find(Of CLS_DOC_GRL01)("dbDOC_GRL01", Example, Sub(o, r)
                o.Id_Dato01 = CInt(r("id")) : o.Dato_Gen = r("descripcion").ToString : o.Longitud = CInt(r("longitud"))
                o.F_Obs = If(r("tipo").ToString = "FECHA", "1", If(r("tipo").ToString = "SINO", "3", "0"))
            End Sub)
        End Function

        ''' <summary>Stores the row; returns (and keeps in Id_Dato01) its id.</summary>
        Public Function Insert() As Integer
            Id_Dato01 = Save("dbDOC_GRL01", Dato_Gen, If(F_Obs = "1", "FECHA", If(F_Obs = "3", "SINO", "TEXTO")), Longitud, Nothing)
            Return Id_Dato01
        End Function
    End Class

    ''' <summary>A number field of a template (dbDOC_NUM03); Dato_Num is its description.</summary>
    Public Class CLS_Doc_Num03
        Inherits CLS_DocFieldRow
        Public Property Id_Num As Integer
        Public Property Dato_Num As String
        Public Property Letra As String
        Public Property O_Num As String
        Public Property C_Num As Integer
        Public Property DefValue As String
        Public Property Valida As String

        Public Shared Function SimpleHelp_FindBy(Example As CLS_Doc_Num03) As CLS_Doc_Num03()
            Return Find(Of CLS_Doc_Num03)("dbDOC_NUM03", Example, Sub(o, r)
                o.Id_Num = CInt(r("id")) : o.Dato_Num = r("descripcion").ToString : o.Letra = r("letra").ToString
            End Sub)
        End Function

        ''' <summary>Stores the row; returns (and keeps in Id_Num) its id.</summary>
        Public Function Insert() As Integer
            Id_Num = Save("dbDOC_NUM03", Dato_Num, "NUMERO", 0, Letra)
            Return Id_Num
        End Function
    End Class

    ''' <summary>A virtual transfer setting (dbCONF_TRANSFVIRTUAL).</summary>
    Public Class CLS_Conf_TransfVirtual
        ''' <summary>Source database provider (column PROVEEDORBD).</summary>
        Public Enum ProveedorBDV
            SQLServer = 0
        End Enum
    End Class

End Namespace
