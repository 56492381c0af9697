Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

''' <summary>
''' Reads the test CFDI files through the module's XML classes.
''' </summary>
Public Class CfdiReadTests

    Private Shared Function Data(name As String) As String
        Return Path.Combine(Path.GetDirectoryName(New Uri(GetType(CfdiReadTests).Assembly.CodeBase).LocalPath), "data", name)
    End Function

    <Fact>
    Public Sub Cfdi33()
        Dim c = cfdv3_3.Comprobante.LoadFromFile(Data("cfdi33.xml"))
        Assert.Equal("AAA010101AAA", c.Emisor.Rfc)
        Assert.Equal("G03", c.Receptor.UsoCFDI)
        Assert.Equal(New Date(2019, 3, 15, 10, 30, 0), c.Fecha)
        Assert.Equal(1640D, c.Total)
        Assert.Equal("04", c.CfdiRelacionados.TipoRelacion)
        Assert.Equal("5FB2822E-396D-4725-8521-CDC4BDD20CCF", c.CfdiRelacionados.CfdiRelacionado.Single().UUID)
        Assert.Equal(2, c.Conceptos.Count)
        Assert.Equal(0.16D, c.Conceptos(0).Impuestos.Traslados.Single().TasaOCuota)
        Assert.Equal("001", c.Conceptos(0).Impuestos.Retenciones.Single().Impuesto)
        Assert.Equal(80D, c.Conceptos(1).Impuestos.Traslados.Single().Importe)
        Assert.Equal(100D, c.Impuestos.TotalImpuestosRetenidos)
        Assert.Equal("002", c.Impuestos.Traslados.Single().Impuesto)
        Dim tfd = c.Complemento.Any.Single(Function(e) e.Name = "tfd:TimbreFiscalDigital")
        Assert.Equal("A1B2C3D4-E5F6-4711-8899-AABBCCDDEEFF", tfd.GetAttribute("UUID"))
    End Sub

    <Fact>
    Public Sub Cfdi32()
        Dim c = cfdv3_2.Comprobante.LoadFromFile(Data("cfdi32.xml"))
        Assert.Equal("Monterrey", c.Emisor.DomicilioFiscal.municipio)
        Assert.Equal("XAXX010101000", c.Receptor.rfc)
        Assert.Equal("06000", c.Receptor.Domicilio.codigoPostal)
        Assert.Equal(50D, c.descuento)
        Assert.Equal("ingreso", c.tipoDeComprobante)
        Assert.Equal("SIL-02", c.Conceptos.Single().noIdentificacion)
        Assert.Equal(152D, c.Impuestos.Traslados.Single().importe)
        Assert.Empty(c.Impuestos.Retenciones)
        Assert.Equal("0F1E2D3C-4B5A-4978-8695-A4B3C2D1E0F9", c.Complemento.Any.Single().GetAttribute("UUID"))
    End Sub

    <Fact>
    Public Sub Cfd22()
        Dim c = cfdv2_2.Comprobante.LoadFromFile(Data("cfd22.xml"))
        Assert.Equal("AAA010101AAA", c.Emisor.rfc)
        Assert.Equal("44130", c.Emisor.DomicilioFiscal.codigoPostal)
        Assert.Equal(New Date(2011, 8, 1, 9, 0, 0), c.fecha)
        Assert.Equal(232D, c.total)
        Assert.Equal(16D, c.Impuestos.Traslados.Single().tasa)
    End Sub

    <Fact>
    Public Sub NoCfdiThrows()
        Assert.Throws(Of InvalidOperationException)(Function() cfdv3_3.Comprobante.LoadFromFile(Data("no_cfdi.xml")))
    End Sub
End Class
