' Builds and emails electronic tax documents identified by a CDC: sales invoices, credit notes for
' returns, and delivery notes. Each public send method follows the same path: copy the SMTP
' settings loaded by the constructor into a new ConfiguracionCorreo, load a Crystal Reports
' template from the application folder, fill it with a dataset from Informes, export it to PDF
' through ExportarReporteRD, write the signed XML stored for that CDC to a file, collect
' recipients with GetCorreos, build the HTML body with BODYCORREO and call Correo.Enviar. Progress
' and errors go to a text log through escribirenarchivo, while a summary of the settings and the
' send result is returned as text. The company code, its description and the settings table are
' shared by all calls and are set when the instance is created.
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Emailer
Imports Funcion
Imports SentInformes
''' <summary>
''' One instance can serve several sends, but the settings table is read only once per instance, so
''' later changes to CONFIGURACION_EMAIL are seen only by a new instance.
''' </summary>
Public Class EnvioCorreo

    ''' <summary>
    ''' Declared first because the initializer of empresadescripcion below calls it, and VB runs
    ''' field initializers in declaration order before the constructor body.
    ''' </summary>
    Dim sentFunction As New Funcion.Funcion
    ''' <summary>
    ''' Replaced by a new instance at the start of each send method and then filled from
    ''' dtmailconfig; ExportarReporteRD and GetCorreos do not use it.
    ''' </summary>
    Dim emailerconfi As ConfiguracionCorreo
    ''' <summary>
    ''' Company code used in every lookup and passed to the report builders; fixed at 1 for all
    ''' sends from this class.
    ''' </summary>
    Dim codempresa As String = "1"
    ''' <summary>
    ''' Read once per instance during field initialization; passed to the invoice and credit-note
    ''' report builders and used as the signature line in BODYCORREO.
    ''' </summary>
    Dim empresadescripcion As String = sentFunction.ExecuteScalar("SELECT DESEMPRESA FROM EMPRESA WHERE CODEMPRESA = " & codempresa)
    Dim puerto As String
    Dim credencial As String
    Dim pass As String
    Dim host As String
    Dim dtmailconfig As New DataTable

    Public Sub New()

        ' Holds every row of CONFIGURACION_EMAIL; the send methods copy from each row in turn, so
        ' with several rows the last one's values are used, and with no rows the configuration
        ' keeps its defaults.
        dtmailconfig = sentFunction.TraerDataTable("SELECT CORREODEENVIO,BCC,CC,PUERTO,HOST,CREDENCIALMAIL,CREDENCIALPASSW FROM CONFIGURACION_EMAIL")
    End Sub

#Region "enviar imprimir"
    ''' <summary>
    ''' Sends the invoice identified by cdc with its PDF and signed XML attached. Failures while
    ''' building the report data are returned as text and a send failure is appended to the returned
    ''' text, while errors in loading the template, exporting, writing the XML or reading recipients
    ''' propagate to the caller.
    ''' </summary>
    Function enviarcorreoVentas(ByVal cdc As String) As String

        Dim texto As String = ""


        texto &= vbCrLf & "Iniciando Envio de Correo.."

        sentFunction.escribirenarchivo("llego a enviarcorreoventas...", "JsonLogsito.txt")


        emailerconfi = New Emailer.ConfiguracionCorreo

        ' Each row overwrites the same properties, so only the last row's settings reach the send.
        For con As Integer = 0 To dtmailconfig.Rows.Count - 1
            emailerconfi.host = dtmailconfig.Rows(con)("HOST")
            emailerconfi.puerto = dtmailconfig.Rows(con)("PUERTO")
            emailerconfi.CredencialMail = dtmailconfig.Rows(con)("CREDENCIALMAIL")
            emailerconfi.CredencialPassword = dtmailconfig.Rows(con)("CREDENCIALPASSW")
            emailerconfi.CorreoDeEnvio = dtmailconfig.Rows(con)("CORREODEENVIO")
            emailerconfi.BCC = dtmailconfig.Rows(con)("BCC")
            emailerconfi.CC = dtmailconfig.Rows(con)("CC")
        Next

        ' The returned text lists host, port and sender accounts but leaves out the password.
        texto &= vbCrLf & "Host: " & emailerconfi.host _
         & vbCrLf & "Puerto: " & emailerconfi.puerto _
         & vbCrLf & "Email: " & emailerconfi.CredencialMail _
         & vbCrLf & "Correo de Envío: " & emailerconfi.CorreoDeEnvio _
         & vbCrLf

        sentFunction.escribirenarchivo("configuraciones del mail:", "JsonLogsito.txt")

        sentFunction.escribirenarchivo(vbCrLf & "Host: " & emailerconfi.host _
         & vbCrLf & "Puerto: " & emailerconfi.puerto _
         & vbCrLf & "Email: " & emailerconfi.CredencialMail _
         & vbCrLf & "Correo de Envío: " & emailerconfi.CorreoDeEnvio _
         & vbCrLf, "JsonLogsito.txt")



        ' The template is resolved against the application's base directory, not the current
        ' working directory.
        Dim reportePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "impresionfacturacionelectronica.rpt")


        sentFunction.escribirenarchivo("ruta del rpt: " & reportePath, "JsonLogsito.txt")


        ' The check only writes a log line; Load below runs whether or not the file is found.
        If Not File.Exists(reportePath) Then
            sentFunction.escribirenarchivo("error, no se encontro el rpt", "JsonLogsito.txt")


        End If

        Dim reporte As New ReportDocument

        sentFunction.escribirenarchivo("antes del load rpt", "JsonLogsito.txt")
        reporte.Load(reportePath)
        sentFunction.escribirenarchivo("despues del load rpt", "JsonLogsito.txt")
        sentFunction.escribirenarchivo("ya instancio el rpt en correoventas", "JsonLogsito.txt")

        Dim Inf As New Informes
        Dim sist As New Funcion.Sistema
        ' The sale code comes from the VENTASDE row whose CDC matches, with single quotes doubled
        ' so a quote inside cdc stays inside the SQL literal.
        Dim codComprobante As Int64 = sentFunction.Validar_Tabla("CODVENTA", "VENTASDE", "CDC = '" & Replace(cdc, "'", "''") & "' ---", cdc, codempresa)
        ' The client is found through the sale, so the recipients and the greeting name both
        ' depend on codComprobante.
        Dim codCliente As Int64 = sentFunction.Validar_Tabla("CODCLIENTE", "VENTAS", "CODVENTA", codComprobante, codempresa)


        ' If any lookup here fails, the error is logged and returned, and no mail is sent.
        Try
            ' The branch code is read as text and appended unquoted to the next query.
            Dim codsucursal As String = sentFunction.ExecuteScalar("SELECT CODSUCURSAL FROM VENTAS WHERE CODVENTA = " & codComprobante)
            Dim desSucursal As String = sentFunction.ExecuteScalar("SELECT DESSUCURSAL FROM SUCURSAL WHERE CODSUCURSAL = " & codsucursal)
            ' The dataset is built against the DsBalance.xsd schema in the application path; the
            ' literal arguments are passed as they stand.
            Dim datosset = Inf.ImpfacturaautoimpresorDE(sist.AppPath & "\DsBalance.xsd", codempresa, empresadescripcion, codsucursal, desSucursal, codComprobante, 2, "", "", "", 1, "")
            ' Needs a Cabecera table with at least one row; if it is missing, the exception lands
            ' in the Catch below and the method returns without sending.
            datosset.Tables("Cabecera").Rows(0).Item("Campo40") = "1"

            reporte.SetDataSource(datosset)
            sentFunction.escribirenarchivo("ya cargo el rpt en correoventas", "JsonLogsito.txt")

        Catch ex As Exception
            ' ex.ToString is logged in full, stack trace included, while only ex.Message goes back
            ' to the caller.
            sentFunction.escribirenarchivo("exex + error: " & ex.ToString, "JsonLogsito.txt")
            Return texto & vbCrLf & "Error al armar el reporte: " & ex.Message
        End Try


        Dim correo As New Correo
        Dim files As New List(Of String)
        ' The signed XML is read from the same VENTASDE row that supplied the sale code.
        Dim xml As String = sentFunction.Descripcion_Tabla("XML_FIRMADO", "VENTASDE", "CDC = '" & Replace(cdc, "'", "''") & "' ----", cdc, codempresa)
        ' Not inside a Try, so if the export throws, ExportarReporteRD logs and rethrows, and this
        ' method ends with that exception instead of returning text.
        Dim kude As String = ExportarReporteRD(reporte)
        ' For invoices the PDF is attached first and the XML second; the other two send methods
        ' use the opposite order.
        files.Add(kude)
        Dim archivoXml As String = NombreArchivoXml(cdc)
        ' The XML file name depends only on the CDC and is relative, so it lands in the current
        ' working directory, and a resend of the same CDC overwrites the earlier file.
        IO.File.WriteAllText(archivoXml, xml)
        files.Add(archivoXml)

        ' CC and BCC are each a one-element array holding the whole configured string.
        correo.BCC = {emailerconfi.BCC}
        correo.CC = {emailerconfi.CC}

        sentFunction.escribirenarchivo("ya recupero los adjuntos en correoventas", "JsonLogsito.txt")

        ' Used as returned; GetCorreos falls back to the configured sender address when the client
        ' has no valid address.
        Dim correos As String = GetCorreos(codCliente)
        sentFunction.escribirenarchivo("ya recupero los correos de los clientes en correoventas", "JsonLogsito.txt")

        sentFunction.escribirenarchivo(correos, "JsonLogsito.txt")
        correo.Adjuntos = files.ToArray
        ' The greeting name is the client's trimmed surname and first name joined by a space, with
        ' NULL parts replaced by empty strings before the join.
        correo.Body = BODYCORREO(sentFunction.Descripcion_Tabla("ISNULL(RTRIM(APELLIDO),'') + ' ' + ISNULL(RTRIM(NOMBRE),'') ", "CLIENTES", "CODCLIENTE", codCliente, codempresa), cdc, "Factura Electrónica")
        correo.Destinatario = correos
        ' The subject names only the CDC, so all three document types share the same subject
        ' pattern.
        correo.Asunto = $"Se ha emitido el comprobante con cdc {cdc}"
        ' Enviar reports a failed send in its returned text; msjerror receives the sender's log lines.
        Try
            Dim msjerror As String = ""
            texto &= vbCrLf & correo.Enviar(emailerconfi, msjerror, True)
        Catch ex As Exception
            texto &= vbCrLf & "Error al enviar el Mail: " & ex.Message
        Finally
        End Try

        Return texto


    End Function
#End Region

#Region "por correo"

    ''' <summary>
    ''' Sends the credit note for a return identified by cdc. Unlike the invoice method, it does not
    ''' catch report-building errors, and when GetCorreos yields an empty string it returns Nothing
    ''' without sending.
    ''' </summary>
    Public Function enviarcorreoDevolucion(ByVal cdc As String) As String
        emailerconfi = New Emailer.ConfiguracionCorreo

        sentFunction.escribirenarchivo("llego a enviarcorreodevolucion...", "JsonLogsito.txt")
        ' Left unassigned until the send completes, so the early return below yields Nothing.
        Dim final As String

        Dim texto As String = ""
        texto &= vbCrLf & "Iniciando Envio de Correo.."

        For con As Integer = 0 To dtmailconfig.Rows.Count - 1
            emailerconfi.host = dtmailconfig.Rows(con)("HOST")
            emailerconfi.puerto = dtmailconfig.Rows(con)("PUERTO")
            emailerconfi.CredencialMail = dtmailconfig.Rows(con)("CREDENCIALMAIL")
            emailerconfi.CredencialPassword = dtmailconfig.Rows(con)("CREDENCIALPASSW")
            emailerconfi.CorreoDeEnvio = dtmailconfig.Rows(con)("CORREODEENVIO")
            emailerconfi.BCC = dtmailconfig.Rows(con)("BCC")
            emailerconfi.CC = dtmailconfig.Rows(con)("CC")
        Next

        texto += vbCrLf & "Host: " & emailerconfi.host _
         & vbCrLf & "Puerto: " & emailerconfi.puerto _
         & vbCrLf & "Email: " & emailerconfi.CredencialMail _
         & vbCrLf & "Correo de Envío: " & emailerconfi.CorreoDeEnvio _
         & vbCrLf

        sentFunction.escribirenarchivo("configuraciones del mail:", "JsonLogsito.txt")

        sentFunction.escribirenarchivo(vbCrLf & "Host: " & emailerconfi.host _
         & vbCrLf & "Puerto: " & emailerconfi.puerto _
         & vbCrLf & "Email: " & emailerconfi.CredencialMail _
         & vbCrLf & "Correo de Envío: " & emailerconfi.CorreoDeEnvio _
         & vbCrLf, "JsonLogsito.txt")


        Dim Inf As New Informes
        Dim sist As New Funcion.Sistema
        Dim reportePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "impNotaCreditoElectronicoº.rpt")

        sentFunction.escribirenarchivo("ruta del rpt: " & reportePath, "JsonLogsito.txt")


        If Not File.Exists(reportePath) Then

            sentFunction.escribirenarchivo("error, no se encontro el rpt", "JsonLogsito.txt")


        End If
        Dim reporte As New ReportDocument

        sentFunction.escribirenarchivo("antes del load rpt", "JsonLogsito.txt")
        reporte.Load(reportePath)
        sentFunction.escribirenarchivo("despues del load rpt", "JsonLogsito.txt")

        sentFunction.escribirenarchivo("ya instancio el rpt en correodevolucion", "JsonLogsito.txt")

        ' The return code comes from the DEVOLUCIONDE row with the matching CDC; the original sale
        ' and client are then read from DEVOLUCION by that code.
        Dim codigodevolucion As Int64 = sentFunction.Validar_Tabla("CODDEVOLUCION", "DEVOLUCIONDE", "CDC = '" & Replace(cdc, "'", "''") & "' ---", cdc, codempresa)
        Dim codventa As Int64 = sentFunction.Validar_Tabla("CODCOMPROBANTE", "DEVOLUCION", "CODDEVOLUCION = '" & codigodevolucion & "' ---", cdc, codempresa)

        Dim codcliente As Int64 = sentFunction.Validar_Tabla("CODCLIENTE", "DEVOLUCION", "CODDEVOLUCION = '" & codigodevolucion & "' ---", cdc, codempresa)
        ' Branch data comes from the original sale, not from the return itself.
        Dim codsucursal As String = sentFunction.ExecuteScalar("SELECT CODSUCURSAL FROM VENTAS WHERE CODVENTA = " & codventa)
        Dim desSucursal As String = sentFunction.ExecuteScalar("SELECT DESSUCURSAL FROM SUCURSAL WHERE CODSUCURSAL = " & codsucursal)

        ' Exceptions from the dataset builder or SetDataSource propagate to the caller, since no
        ' Try surrounds these steps.
        reporte.SetDataSource(Inf.ImpDevolucionNvoFormatoAUT_2022(sist.AppPath & "\DsBalance.xsd", codempresa, empresadescripcion, codsucursal, desSucursal, codigodevolucion, 2, "", codventa, "", "", "", "", "", 0, 0))
        sentFunction.escribirenarchivo("ya cargo el rpt en correodevolucion", "JsonLogsito.txt")

        Dim files As New List(Of String)
        Dim xml As String = sentFunction.Descripcion_Tabla("XML_FIRMADO", "DEVOLUCIONDE", "CDC = '" & Replace(cdc, "'", "''") & "' ----", cdc, codempresa)

        ' Written before the PDF export, so if the export throws, the XML file is already on disk.
        Dim archivoXml As String = NombreArchivoXml(cdc)
        IO.File.WriteAllText(archivoXml, xml)
        files.Add(archivoXml)
        Dim kude As String = ExportarReporteRD(reporte)
        files.Add(kude)
        sentFunction.escribirenarchivo("ya recupero los adjuntos en correodevolucion", "JsonLogsito.txt")

        Dim correos As String = GetCorreos(codcliente)
        ' Checked only after both attachments are written, so an early return still leaves the XML
        ' and PDF files in place.
        If correos = "" Then
            Return final

        End If
        sentFunction.escribirenarchivo("ya recupero los correos de los clientes en correodevolucion", "JsonLogsito.txt")

        sentFunction.escribirenarchivo(correos, "JsonLogsito.txt")
        Dim correo As New Correo
        correo.BCC = {emailerconfi.BCC}
        correo.CC = {emailerconfi.CC}
        correo.Adjuntos = files.ToArray
        correo.Body = BODYCORREO(sentFunction.Descripcion_Tabla("ISNULL(RTRIM(APELLIDO),'') + ' ' + ISNULL(RTRIM(NOMBRE),'') ", "CLIENTES", "CODCLIENTE", codcliente, codempresa), cdc, "Nota de Crédito Electrónica")
        correo.Destinatario = correos
        correo.Asunto = $"Se ha emitido el comprobante con cdc {cdc}"
        ' Unlike the sales method, this call passes no log string, so the sender's log lines are
        ' discarded.
        texto &= vbCrLf & correo.Enviar(emailerconfi, True)
        final = texto
        Return final

    End Function

#End Region

#Region "remision electronica"


    ''' <summary>
    ''' Sends the delivery note identified by CDC. One query supplies the delivery number, sale and
    ''' client, the settings summary is returned but not written to the log, and an empty recipient
    ''' string makes the method return Nothing.
    ''' </summary>
    Public Function enviarcorreoRemisionElectronica(ByVal CDC As String) As String

        Dim final As String

        Dim texto As String = ""

        texto &= vbCrLf & "Iniciando Envio de Correo.."

        emailerconfi = New Emailer.ConfiguracionCorreo

        For con As Integer = 0 To dtmailconfig.Rows.Count - 1
            emailerconfi.host = dtmailconfig.Rows(con)("HOST")
            emailerconfi.puerto = dtmailconfig.Rows(con)("PUERTO")
            emailerconfi.CredencialMail = dtmailconfig.Rows(con)("CREDENCIALMAIL")
            emailerconfi.CredencialPassword = dtmailconfig.Rows(con)("CREDENCIALPASSW")
            emailerconfi.CorreoDeEnvio = dtmailconfig.Rows(con)("CORREODEENVIO")
            emailerconfi.BCC = dtmailconfig.Rows(con)("BCC")
            emailerconfi.CC = dtmailconfig.Rows(con)("CC")
        Next

        texto += vbCrLf & "Host: " & emailerconfi.host _
         & vbCrLf & "Puerto: " & emailerconfi.puerto _
         & vbCrLf & "Email: " & emailerconfi.CredencialMail _
         & vbCrLf & "Correo de Envío: " & emailerconfi.CorreoDeEnvio _
         & vbCrLf

        Dim reportePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "impNotaRemisionUltimo.rpt")


        sentFunction.escribirenarchivo("ruta del rpt: " & reportePath, "JsonLogsito.txt")

        If Not File.Exists(reportePath) Then

            sentFunction.escribirenarchivo("error, no se encontro el rpt", "JsonLogsito.txt")

        End If

        Dim reporte As New ReportDocument

        sentFunction.escribirenarchivo("antes del load rpt", "JsonLogsito.txt")
        reporte.Load(reportePath)
        sentFunction.escribirenarchivo("despues del load rpt", "JsonLogsito.txt")

        Dim Inf As New Informes
        Dim sist As New Funcion.Sistema
        ' Joins the delivery detail row for this CDC to its header by CODENTREGA and reaches the
        ' client through the sale; Rows(0) throws when the CDC matches no row, and when there are
        ' several matches only the first is used.
        Dim dtrecuperado As DataRow = sentFunction.TraerDataTable("SELECT V.CODENTREGA, V.NUMREMISION, NROTIMBRADO, 
CONVERT(VARCHAR(10),INICIOVALIDEZTIMBRADO,103) AS INICIOVALIDEZ, SERIE, CODCOMPROBANTE, V.CODVENTA,(SELECT CODCLIENTE FROM CLIENTES WHERE CODCLIENTE = (SELECT CODCLIENTE FROM VENTAS VE WHERE VE.CODVENTA = V.CODVENTA)) CODCLIENTE
 FROM VENTASENTREGADE VDE JOIN VENTASENTREGA V ON V.CODENTREGA = VDE.CODENTREGA WHERE 
VDE.CDC ='" & Replace(CDC, "'", "''") & "'").Rows(0)
        Dim codEntrega As String = dtrecuperado.Item("CODENTREGA")
        Dim numRemision As String = dtrecuperado.Item("NUMREMISION")
        Dim codComprobante As String = dtrecuperado.Item("CODCOMPROBANTE")
        Dim nroTimbrado As String = dtrecuperado.Item("NROTIMBRADO")
        Dim inicioValidez As String = dtrecuperado.Item("INICIOVALIDEZ")
        Dim codventa As String = dtrecuperado.Item("CODVENTA")
        ' The client code is held as text and converted to Int64 when it is passed to GetCorreos.
        Dim codCliente As String = dtrecuperado.Item("CODCLIENTE")
        ' The report data is selected by delivery number and sale code; the branch lookup that the
        ' other two methods do is not done here.
        reporte.SetDataSource(Inf.ImpEntregaMercaderiaElectronico(sist.AppPath & "\DsBalance.xsd", codempresa, numRemision, 0, codventa))


        Dim files As New List(Of String)
        Dim xml As String = sentFunction.Descripcion_Tabla("XML_FIRMADO", "VENTASENTREGADE", "CDC = '" & Replace(CDC, "'", "''") & "' ----", CDC, codempresa)

        Dim archivoXml As String = NombreArchivoXml(CDC)
        IO.File.WriteAllText(archivoXml, xml)
        files.Add(archivoXml)
        Dim kude As String = ExportarReporteRD(reporte)
        files.Add(kude)

        Dim correos As String = GetCorreos(codCliente)
        If correos = "" Then
            Return final
        End If
        Dim correo As New Correo
        correo.BCC = {emailerconfi.BCC}
        correo.CC = {emailerconfi.CC}
        correo.Adjuntos = files.ToArray
        correo.Body = BODYCORREO(sentFunction.Descripcion_Tabla("ISNULL(RTRIM(APELLIDO),'') + ' ' + ISNULL(RTRIM(NOMBRE),'') ", "CLIENTES", "CODCLIENTE", codCliente, codempresa), CDC, "Nota de Remisión Electrónica")
        correo.Destinatario = correos
        correo.Asunto = $"Se ha emitido el comprobante con cdc {CDC}"
        texto &= vbCrLf & correo.Enviar(emailerconfi, True)
        final = texto
        Return final


    End Function



#End Region

    ''' <summary>
    ''' Writes the report to a PDF and returns its relative name, which resolves against the current
    ''' working directory rather than the application folder.
    ''' </summary>
    Function ExportarReporte(ByVal Reporte As ReportClass) As String
        Dim r As New Random
        ' The name is built from the short date with its slashes removed, the hour, the second and
        ' a draw from 0 to 999; the second and the draw have no separator, so hour 14, second 7
        ' and draw 42 end the name in _14_742.pdf, and minutes are not included.
        Dim nombre As String = "Report_" & Now.ToShortDateString.Replace("/", "") & "_" & Now.Hour & "_" & Now.Second & r.Next(0, 1000) & ".pdf"

        Dim DiskOpts As New DiskFileDestinationOptions
        Dim FormatOpts As New PdfRtfWordFormatOptions

        DiskOpts.DiskFileName = nombre

        With Reporte.ExportOptions
            .ExportDestinationType = ExportDestinationType.DiskFile
            .ExportFormatType = ExportFormatType.PortableDocFormat
            .DestinationOptions = DiskOpts
            .FormatOptions = FormatOpts
        End With
        Reporte.Export()

        Return nombre


    End Function

    ''' <summary>
    ''' Returns the full path of the exported PDF. If any step throws, the error is logged and
    ''' thrown again.
    ''' </summary>
    Function ExportarReporteRD(ByVal Reporte As ReportDocument) As String
        Try

            sentFunction.escribirenarchivo("iniciando: ExportarReporteRD", "JsonLogsito.txt")
            Dim r As New Random
            ' The name carries the timestamp down to the second plus a draw from 0 to 999; at
            ' 14:05:09 with draw 37 it ends in _140509_37.pdf.
            Dim nombre As String = String.Format("Reporte_{0:yyyyMMdd_HHmmss}_{1}.pdf", Now, r.Next(1000))
            ' Unlike ExportarReporte, the file goes under the application base directory and the
            ' full path is returned, which the callers add to the attachments.
            Dim rutaCompleta As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, nombre)

            sentFunction.escribirenarchivo("paso la primera parte (obtener el nombre del archivo random)", "JsonLogsito.txt")

            Dim diskOpts As New DiskFileDestinationOptions With {.DiskFileName = rutaCompleta}
            sentFunction.escribirenarchivo("paso la segunda parte (objeto de DiskFileDestinationOptions)", "JsonLogsito.txt")

            With Reporte.ExportOptions
                sentFunction.escribirenarchivo("paso la tercera parte: ExportOptions", "JsonLogsito.txt")

                .ExportDestinationType = ExportDestinationType.DiskFile
                sentFunction.escribirenarchivo("paso la cuarta parte", "JsonLogsito.txt")

                .ExportFormatType = ExportFormatType.PortableDocFormat
                sentFunction.escribirenarchivo("paso la quinta parte", "JsonLogsito.txt")

                .DestinationOptions = diskOpts
                sentFunction.escribirenarchivo("paso la sexta parte", "JsonLogsito.txt")
                ' Default PDF format options are used.
                .FormatOptions = New PdfRtfWordFormatOptions
                sentFunction.escribirenarchivo("paso la septima parte", "JsonLogsito.txt")

            End With
            Reporte.Export()
            sentFunction.escribirenarchivo("en teoria ya exporto el pdf", "JsonLogsito.txt")

            Return rutaCompleta
        Catch ex As Exception
            sentFunction.escribirenarchivo("(exex) exploto en el exportar pdf: " & ex.ToString, "JsonLogsito.txt")
            ' Throw without an argument keeps the original stack trace for the caller.
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds the relative name XML_&lt;cdc&gt;.xml. A CDC with any character that is invalid in
    ''' file names, or with a separator that would turn the name into a path, makes it throw
    ''' ArgumentException, so the XML is only ever written under a plain file name.
    ''' </summary>
    Private Function NombreArchivoXml(ByVal cdc As String) As String
        Dim nombre As String = "XML_" & cdc & ".xml"
        ' For example, cdc a\b gives XML_a\b.xml, whose GetFileName is b.xml, so the two checks
        ' both reject it.
        If nombre.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse Path.GetFileName(nombre) <> nombre Then
            Throw New ArgumentException("CDC no válido para nombre de archivo", "cdc")
        End If
        Return nombre
    End Function

    ''' <summary>
    ''' Returns the client's valid addresses from EMAIL, EMAIL2 and EMAILSET as one comma-separated
    ''' string, each checked by IsValidEmail; when none passes, the configured sender address from
    ''' CONFIGURACION_EMAIL is returned instead.
    ''' </summary>
    Function GetCorreos(ByVal codCliente As Int64) As String

        Dim correo1 As String = sentFunction.ExecuteScalar("SELECT RTRIM(EMAIL) FROM CLIENTES WHERE CODCLIENTE = " & codCliente)
        Dim correo2 As String = sentFunction.ExecuteScalar("SELECT RTRIM(EMAIL2) FROM CLIENTES WHERE CODCLIENTE = " & codCliente)
        Dim correo3 As String = sentFunction.ExecuteScalar("SELECT RTRIM(EMAILSET) FROM CLIENTES WHERE CODCLIENTE = " & codCliente)
        Dim correosvalidos As String = ""

        Dim correoorigen As String = sentFunction.ExecuteScalar("SELECT CORREODEENVIO FROM CONFIGURACION_EMAIL")
        ' With a debugger attached, all three addresses are replaced by the same fixed test
        ' address, so clients are not mailed while debugging and the list holds that address three
        ' times.
        If Debugger.IsAttached Then

            correo1 = "pruebas@correo.example"
            correo2 = "pruebas@correo.example"
            correo3 = "pruebas@correo.example"


        End If
        ' Each accepted address is followed by a comma; with EMAIL and EMAILSET valid and EMAIL2
        ' invalid, the string becomes a,c, before the trailing comma is cut.
        If sentFunction.IsValidEmail(correo1) Then
            correosvalidos = correo1 & ","
        End If

        If sentFunction.IsValidEmail(correo2) Then
            correosvalidos &= correo2 & ","
        End If

        If sentFunction.IsValidEmail(correo3) Then
            correosvalidos &= correo3 & ","
        End If

        If correosvalidos.Trim = "" Then
            correosvalidos = correoorigen
            Return correosvalidos
        End If

        ' Cuts from the last comma, turning a,c, into a,c; this line is reached only when at least
        ' one address was added, so a comma is always there.
        correosvalidos = correosvalidos.Substring(0, correosvalidos.LastIndexOf(","))

        Return correosvalidos

    End Function

    ''' <summary>
    ''' Returns an HTML page with inline styles: tipo is used in the title, the heading and the
    ''' opening sentence, cliente in the greeting, cdc in bold, and empresadescripcion as the
    ''' signature.
    ''' </summary>
    Function BODYCORREO(cliente As String, cdc As String, tipo As String)
        Dim body As String = "<!DOCTYPE html>
<html>
  <head>
    <title>" + tipo + " emitida</title>
    <meta charset=""utf-8"" />
    <style>
      body {
        font-family: Arial, sans-serif;
        font-size: 16px;
        line-height: 1.5;
        color: #333;
      }
      h1 {
        font-size: 24px;
        font-weight: bold;
        text-align: center;
        margin-top: 0;
      }
      p {
        margin: 20px 0;
      }
      .container {
        max-width: 600px;
        margin: 0 auto;
        padding: 20px;
        border: 1px solid #ccc;
        border-radius: 10px;
      }
      .button {
        display: inline-block;
        padding: 10px 20px;
        background-color: #007bff;
        color: #fff;
        border-radius: 5px;
        text-decoration: none;
        margin: 20px 0;
      }
      .button:hover {
        background-color: #0062cc;
      }
    </style>
  </head>
  <body>
    <div class=""container"">
      <h1>" + tipo + " emitida</h1>
      <p>Estimado/a " + cliente + "</p>
      <p>Le informamos que su " + tipo + " ha sido emitida correctamente y se encuentra adjunta a este correo electrónico.</p>
      <p>Por favor, revise la información detallada en la factura y póngase en contacto con nosotros si encuentra algún error o tiene alguna pregunta.</p>
      <p>El kuDE del documento con CDC <b>" + cdc + "</b> se encuentra adjunto a este correo. </p>
      <p>Gracias por su confianza en nuestros servicios.</p>
      <p>Saludos cordiales,</p>
      <p>" + empresadescripcion + "</p>
    </div>
  </body>
</html>"

        Return body
    End Function



End Class
