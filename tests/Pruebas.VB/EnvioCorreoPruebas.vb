Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports EnviodeCorreos
Imports MimeKit

Public Class EnvioCorreoPruebas

    ''' <summary>
    ''' Finds the one attachment whose file name starts with the prefix and reads its content as
    ''' text; Single throws when no attachment or more than one matches, so each call also checks
    ''' that the prefix is unique in the message.
    ''' </summary>
    Private Shared Function Adjunto(ByVal correo As MimeMessage, ByVal prefijo As String) As String
        Using lector As New StreamReader(CType(correo.Attachments.Single(Function(a) a.ContentDisposition.FileName.StartsWith(prefijo)), MimePart).Content.Open())
            Return lector.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Parses every file in the maildir "new" folder as a MIME message, so the list holds each mail
    ''' the SMTP server received since the folder was last emptied.
    ''' </summary>
    Private Shared Function Correos() As List(Of MimeMessage)
        Return Directory.GetFiles(Path.Combine(Trabajo, "maildir", "new")).Select(Function(f) MimeMessage.Load(f)).ToList()
    End Function

    <Fact>
    Public Sub ExportarEscribeElArchivoDelReporte()
        CargarComprobantes()
        Dim envio As New EnvioCorreo
        ' Builds the report's data set through the same informes call the program uses, so the
        ' exported file reflects real query results rather than hand-made rows.
        Dim datos = New SentInformes.Informes().ImpfacturaautoimpresorDE(New Funcion.Sistema().DLLPath & "\DsBalance.xsd", "1", "EMPRESA S.A.", "1", "CASA CENTRAL", 1, 2, "", "", "", 1, "")

        Dim reporte As New ReportDocument
        reporte.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "impresionfacturacionelectronica.rpt"))
        reporte.SetDataSource(datos)
        ' ExportarReporteRD hands back a full path in the test's base directory, which the next
        ' assertion checks by rebuilding it from the file name alone.
        Dim archivo = envio.ExportarReporteRD(reporte)
        Assert.Equal(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Path.GetFileName(archivo)), archivo)
        Dim texto = File.ReadAllText(archivo)
        ' The exported file's text carries the data as XML elements, so the test checks header
        ' values (number, customer, CDC) and both product lines by substring.
        For Each esperado In {"<NUMERO>001-001-0000001</NUMERO>", "<CLIENTE>PEREZ JUAN</CLIENTE>", "<CDC>" & CdcFactura & "</CDC>", "<DESPRODUCTO>YERBA MATE</DESPRODUCTO>", "<DESPRODUCTO>AZUCAR</DESPRODUCTO>"}
            Assert.Contains(esperado, texto)
        Next

        ' A ReportClass gets no Load here; ExportarReporte returns a bare name of the form
        ' Report_n_n_n.pdf, read back relative to the current directory.
        Dim clase As New ReportClass
        clase.SetDataSource(datos)
        Dim nombre = envio.ExportarReporte(clase)
        Assert.Matches("^Report_\d+_\d+_\d+\.pdf$", nombre)
        Assert.Contains("<NUMERO>001-001-0000001</NUMERO>", File.ReadAllText(nombre))
        ' Both exported files are removed so later runs and the leftover check in the next test
        ' start clean.
        File.Delete(archivo)
        File.Delete(nombre)
    End Sub

    <Fact>
    Public Sub ElKudeDeCadaComprobanteLlevaSuEncabezadoYSusLineas()
        CargarComprobantes()
        ' Leftover Reporte_*.pdf files are deleted first, so the empty-folder assertion at the end
        ' proves the three sending calls removed their own temporary reports.
        Array.ForEach(Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "Reporte_*.pdf"), AddressOf File.Delete)
        ' Three UPDATEs in one batch give each voucher table a distinct signed XML, which lets
        ' each mail's XML_ attachment be matched to its source exactly.
        Sql("UPDATE VENTASDE SET XML_FIRMADO = '<rDE>factura</rDE>' UPDATE DEVOLUCIONDE SET XML_FIRMADO = '<rDE>nota</rDE>' UPDATE VENTASENTREGADE SET XML_FIRMADO = '<rDE>entrega</rDE>'")
        Dim envio As New EnvioCorreo

        Assert.Contains("Correo Enviado Correctamente!!", envio.enviarcorreoVentas(CdcFactura))
        Assert.Contains("Correo Enviado Correctamente!!", envio.enviarcorreoDevolucion(CdcNotaCredito))
        Assert.Contains("Correo Enviado Correctamente!!", envio.enviarcorreoRemisionElectronica(CdcNotaEntrega))

        Dim recibidos = Correos()
        Assert.Equal(3, recibidos.Count)
        ' Each message is identified by a subject ending in its CDC; Single fails if two mails
        ' share one.
        Dim factura = recibidos.Single(Function(c) c.Subject.EndsWith(CdcFactura))
        Assert.Contains("<CDC>" & CdcFactura & "</CDC>", Adjunto(factura, "Reporte_"))
        Assert.Contains("<DESPRODUCTO>AZUCAR</DESPRODUCTO>", Adjunto(factura, "Reporte_"))
        Assert.Equal("<rDE>factura</rDE>", Adjunto(factura, "XML_"))
        Assert.Contains("Factura Electrónica emitida", factura.HtmlBody)
        Assert.Contains("Estimado/a PEREZ JUAN", factura.HtmlBody)

        Dim nota = recibidos.Single(Function(c) c.Subject.EndsWith(CdcNotaCredito))
        Assert.Contains("<NUMERO>001-001-0000002</NUMERO>", Adjunto(nota, "Reporte_"))
        Assert.Contains("<CANTIDAD>1.00000</CANTIDAD>", Adjunto(nota, "Reporte_"))
        Assert.Equal("<rDE>nota</rDE>", Adjunto(nota, "XML_"))

        Dim entrega = recibidos.Single(Function(c) c.Subject.EndsWith(CdcNotaEntrega))
        Assert.Contains("<NUMERO>001-001-0000004</NUMERO>", Adjunto(entrega, "Reporte_"))
        Assert.Contains("<DESPRODUCTO>YERBA MATE</DESPRODUCTO>", Adjunto(entrega, "Reporte_"))
        Assert.Equal("<rDE>entrega</rDE>", Adjunto(entrega, "XML_"))

        ' Every one of the three mails goes to the single EMAIL address of the customer, with no
        ' extra recipients.
        Assert.All(recibidos, Sub(c) Assert.Equal("juan@cliente.com.py", c.To.Mailboxes.Single().Address))
        Assert.Empty(Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "Reporte_*.pdf"))
    End Sub

    <Fact>
    Public Sub SinCorreoValidoElClienteRecibeEnLaDireccionDelRemitente()
        CargarComprobantes()
        ' With an address on the .example domain and no EMAIL2, GetCorreos falls back to the
        ' sender address instead of the customer's.
        Sql("UPDATE CLIENTES SET EMAIL = 'juan@cliente.example', EMAIL2 = NULL")
        Dim envio As New EnvioCorreo
        Assert.Equal("facturacion@empresa.example", envio.GetCorreos(1))
        Sql("UPDATE CLIENTES SET EMAIL = 'juan@cliente.com.py', EMAIL2 = 'ana@cliente.com.py', EMAILSET = 'set@cliente.com.py'")
        ' Valid addresses are joined with commas in EMAIL, EMAIL2, EMAILSET order.
        Assert.Equal("juan@cliente.com.py,ana@cliente.com.py,set@cliente.com.py", envio.GetCorreos(1))
    End Sub

End Class
