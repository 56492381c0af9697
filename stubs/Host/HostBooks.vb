' Stands in for the host's own books, found in every host database: its invoicing books (issued CFDI of the month eFact_Cfds<yyyyMM>,
' received CFDI eFact_ReceivedCFD, document types eFact_OperType, operations eFacturas), the SAT catalogs c_*_ENC and the year book Anios,
' each with the fields the module reads and writes. The host install (CLS_AssemblyStructure) makes them beside a module's books.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer

    ''' <summary>The host's own books and the years of its year book.</summary>
    Public Class CLS_HostBooks
        Private Const CfdNumbers As String = "FolioApprovalNumber FolioApprovalYear FolioNumber OperationType SerieId OperationBookId OperationId SubTotal Descuento TasaIVA IVA " &
            "IvaRetenido IsrRetenido Total IsCancelled IsSent IsPaid IsProgramado Paridad IsInGuardata IsValid IsCancelledInGuardata EstatusRelacion EstadoPagado EstatusCancelacion " &
            "IDCliente AgrupacionId IsCancelledSAT SendToHub PSECFDICAN"
        Private Const CfdDates As String = "InvoiceDate FechaTimbrado CancelledOn CancelledOnSAT PaidOn"
        Private Const CfdTexts As String = "version FolioSeries CertificateSerialNumber OriginalString DigitalSeal CFDXML Email ReceptorRFC ReceptorName ReceptorResponse NoControl " &
            "NoDeOrden NoRemision Pedimento FhaPedimento Aduana UUID EmisorClave EmisorRFC EmisorName Moneda ClaveCliente Departamento PDFFile AcuseCancelado PSECFDI TotalEnLetras " &
            "CertificadoSAT TimbreDigital LugarExpedicion FolioCancelacion Sucursal"

        ''' <summary>The books; the SAT catalogs and Anios keep their own table names, which the module's SQL names.</summary>
        Public Shared Function GetBookStructures() As List(Of CLS_BookStructure)
            Return New List(Of CLS_BookStructure) From {
                Book($"eFact_Cfds{Date.Today:yyyyMM}", False, CfdNumbers, CfdDates, CfdTexts), Book("eFact_ReceivedCFD", False, CfdNumbers, CfdDates, CfdTexts),
                Book("eFact_OperType", False, "TipoOperacion CFDType CFDDirection EsRetencion", "", "TypeDescription ReportName Report ReportType"),
                Book("eFacturas", False, "IsGenerated IsCancelled IsProgramado IsPaid EstadoPagado ComprobanteId ComprobanteBookId Paridad SubTotal Total Pedido",
                     "InvoiceDate PaidOn PDFGeneratedOn", "FolioSerie FolioNumber UUID Moneda cxcFolioPoliza cxcFolioPolizaCanc"),
                Book("c_CodigoPostal_ENC", True, "", "", "c_CodigoPostal c_Estado c_Municipio c_Localidad EstimuloFranjaFronteriza"),
                Book("c_Estado_ENC", True, "", "", "c_Estado c_Pais NombreEstado"), Book("c_Municipio_ENC", True, "", "", "c_Municipio c_Estado Descripcion"),
                Book("c_Localidad_ENC", True, "", "", "c_Localidad c_Estado Descripcion"), Book("Anios", True, "NumeroAnio", "", "")}
        End Function

        ''' <summary>Makes the books (completing the ones that exist) and gives the year book the years 2000 to 2100 when it has none.</summary>
        Public Shared Sub Create(ConnectionString As String)
            For Each s As CLS_BookStructure In GetBookStructures()
                Call New CLS_Book With {.ConnectionString = ConnectionString}.CreateBook(s)
            Next
            SqlHelper.ExecuteNonQuery("INSERT INTO anios (cve_bloq, num_doc, numeroanio) SELECT b.cve_bloq, y - 1999, y FROM dbconf_bloq b, generate_series(2000, 2100) y " &
                "WHERE b.des_bloq = 'Anios' AND NOT EXISTS (SELECT 1 FROM anios); UPDATE dbconf_bloq SET fol_act = greatest(fol_act, 102) WHERE des_bloq = 'Anios'", ConnectionString)
        End Sub

        ''' <summary>A book with its fields by kind (names separated by spaces); Named gives its tables the book's name (_ENC, _DET).</summary>
        Private Shared Function Book(Name As String, Named As Boolean, Numbers As String, Dates As String, Texts As String) As CLS_BookStructure
            Dim t As New CLS_Template With {.Description = Name, .Version = "1.0.0.0"}
            For Each g In {(Numbers, "NUMERO"), (Dates, "FECHA"), (Texts, "TEXTO")}
                For Each f As String In g.Item1.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                    t.Fields.Add(New CLS_Template_Fields With {.FieldName = f, .Description = f, .FieldType = g.Item2, .Length = 255, .SectionType = "E"})
                Next
            Next
            Return New CLS_BookStructure("Host", New CLS_BookInfo With {.Name = Name, .Description = Name, .HeaderTableName = If(Named, Name, ""),
                .DetailTableName = If(Named, Name.Replace("_ENC", "") & "_DET", "")}, Name, t)
        End Function
    End Class

End Namespace
