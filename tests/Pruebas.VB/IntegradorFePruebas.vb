Imports System.Configuration
Imports System.IO
Imports System.Text.RegularExpressions
Imports FacturacionElectronica

''' <summary>
''' Drives the electronic-invoicing window (IntegradorFe) end to end in xUnit tests, clicking its
''' buttons and reading its log box, labels and the database to check each consultation batch. Each
''' test loads vouchers and the canned query responses, opens a Ventana, starts the process and
''' waits until the log shows enough finished batches. Ventana stops the process and waits for the
''' running batch on disposal, so each Using block leaves no batch writing to a closed form. Start
''' and stop go through Responder with an answer that defaults to Yes.
''' </summary>
Public Class IntegradorFePruebas

    Private Shared Function Log(ByVal ventana As Form) As String
        Return Control(Of TextBox)(ventana, "LOGCONSULTA").Text
    End Function

    Private Shared Function Lotes(ByVal ventana As Form) As Integer
        ' Counts batch markers by how much the text shrinks when they are removed, divided with
        ' integer division by the marker length; two markers shrink the log by 28 characters, and
        ' 28 \ 14 gives 2.
        Return (Log(ventana).Length - Log(ventana).Replace("LOTE CONCLUIDO", "").Length) \ "LOTE CONCLUIDO".Length
    End Function

    ''' <summary>
    ''' Clicks start inside Responder with the chosen answer, so passing No exercises the refusal
    ''' path.
    ''' </summary>
    Private Shared Sub Iniciar(ByVal ventana As Form, Optional ByVal respuesta As DialogResult = DialogResult.Yes)
        Responder(respuesta, Sub() Control(Of Button)(ventana, "btniniciarprocesos").PerformClick())
    End Sub

    Private Shared Sub Detener(ByVal ventana As Form, Optional ByVal respuesta As DialogResult = DialogResult.Yes)
        Responder(respuesta, Sub() Control(Of Button)(ventana, "btndetenerprocesos").PerformClick())
    End Sub

    ''' <summary>
    ''' La ventana de las pruebas: al cerrarse detiene el proceso y espera que termine el lote, para
    ''' que ningún lote escriba en una ventana cerrada ni deje abierto un cuadro de mensaje.
    ''' </summary>
    Private Class Ventana
        Inherits IntegradorFe

        Public Sub New(ByVal segundos As Integer)
            ' Only the interval in seconds varies between tests; the first constructor argument is
            ' fixed.
            MyBase.New(1000, segundos)
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The IsDisposed check keeps a second Dispose call from stopping or waiting again.
            If disposing AndAlso Not IsDisposed Then
                If Control(Of Button)(Me, "btndetenerprocesos").Enabled Then Detener(Me)
                ' The running flag is private to IntegradorFe, so it is read by reflection on each
                ' poll.
                Dim enCurso = GetType(IntegradorFe).GetField("isRunning", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                ' Waits up to a limit of 120 for the flag to clear, answering OK inside Responder;
                ' base disposal runs only after this, so the batch finishes before the form is
                ' torn down.
                Responder(DialogResult.OK, Sub() Esperar(Function() Not CBool(enCurso.GetValue(Me)), 120))
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Private Shared Function Abrir(ByVal segundos As Integer) As IntegradorFe
        Dim ventana As New Ventana(segundos)
        ventana.Show()
        ' Pumps pending messages once so the shown form is laid out before tests read its
        ' controls.
        Application.DoEvents()
        Return ventana
    End Function

    <Fact>
    Public Sub LaVentanaMuestraElIntervaloDelAppConfig()
        ' Uses the application's own window factory, so the labels must match the configured
        ' interval and the stop button starts disabled.
        Using ventana = Program.CrearVentana()
            ventana.Show()
            Application.DoEvents()
            Dim n = ConfigurationManager.AppSettings("INTERVALOENTRESESIONES")
            Assert.Equal("Intérvalo entre Procesos: " & n & " Segundos", Control(Of Label)(ventana, "lblintervalo").Text)
            Assert.Equal(n & " Segundos", Control(Of Label)(ventana, "lblcontador").Text)
            Assert.False(Control(Of Button)(ventana, "btndetenerprocesos").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ElLoteRegistraLaRespuestaDeCadaComprobante()
        CargarComprobantes()
        ' Clearing the last run lets the wait below tell when this batch has written it.
        Sql("UPDATE ACTUALIZADORESTADOSET SET ULTIMAEJECUCION = NULL")
        ' The delivery note gets no canned response, which is why its error line is expected in
        ' the log.
        Documentos("{" & Respuesta(CdcFactura, "VERIFICADO", 77) & "," & Respuesta(CdcNotaCredito, "RECHAZADO", 78) & "," & Respuesta(CdcRemision, "EN PROCESO", 79) & "}")
        Using ventana = Abrir(60)
            Iniciar(ventana)
            ' Waits for both the finished-batch marker and the last-run time, so the assertions
            ' below see the stored results.
            Assert.True(Esperar(Function() Lotes(ventana) = 1 AndAlso Valor("SELECT ULTIMAEJECUCION FROM ACTUALIZADORESTADOSET") IsNot Nothing))

            ' UNION ALL stacks one column per SELECT, so with a single row the array follows the
            ' SELECT order: state, operation id, queued flag, message, signed XML and batch
            ' number; VERIFICADO is stored as APROBADO.
            Assert.Equal({"APROBADO", "77", "0", Nothing, "<rDE Id='" & CdcFactura & "'/>", "77"},
                         Sql("SELECT ESTADOSET FROM VENTASDE UNION ALL SELECT RTRIM(ID_OPERACION) FROM VENTASDE UNION ALL SELECT RTRIM(ENCOLADO) FROM VENTASDE UNION ALL SELECT MENSAJESET FROM VENTASDE UNION ALL SELECT XML_FIRMADO FROM VENTASDE UNION ALL SELECT NUMEROLOTE FROM VENTASDE"))
            Assert.Equal({"RECHAZADO", "78", "0", Nothing}, Sql("SELECT ESTADOSET FROM DEVOLUCIONDE UNION ALL SELECT RTRIM(ID_OPERACION) FROM DEVOLUCIONDE UNION ALL SELECT RTRIM(ENCOLADO) FROM DEVOLUCIONDE UNION ALL SELECT NUMEROLOTE FROM DEVOLUCIONDE"))
            ' EN PROCESO leaves the state empty and keeps the remission queued.
            Assert.Equal({Nothing, "1"}, Sql("SELECT ESTADOSET FROM REMISIONDE UNION ALL SELECT RTRIM(ENCOLADO) FROM REMISIONDE"))
            Assert.Equal({Nothing, "1"}, Sql("SELECT ESTADOSET FROM VENTASENTREGADE UNION ALL SELECT RTRIM(ENCOLADO) FROM VENTASENTREGADE"))

            Dim texto = Log(ventana)
            Assert.Contains("Inicio del Proceso de Consulta de Comprobantes", texto)
            Assert.Contains("Comprobante actualizado Aprobada (FACTURA): 1", texto)
            Assert.Contains("Correo Enviado Correctamente!!", texto)
            Assert.Contains("Comprobante actualizado Rechazado (NOTACREDITO): 2", texto)
            Assert.Contains("Iniciando Consulta del Comprobante (REMISION): 3", texto)
            Assert.Contains("(<>200) Error en la consulta del comprobante (NOTAENTREGA):4", texto)

            ' El correo de la factura aprobada, con el KuDE y el XML firmado.
            Dim correo = Assert.Single(Buzon())
            Assert.Contains("To: juan@cliente.com.py", correo)
            Assert.Contains("Subject: Se ha emitido el comprobante con cdc", correo)
            Assert.Contains("filename=Reporte_", correo)
            Assert.Contains("filename=XML_" & CdcFactura & ".xml", correo)
            ' The XML is attached without leaving a copy in the working directory.
            Assert.False(File.Exists("XML_" & CdcFactura & ".xml"))
        End Using
    End Sub

    <Fact>
    Public Sub LaNotaDeCreditoYLaNotaDeEntregaAprobadasSeEnvianConSusAdjuntos()
        CargarComprobantes()
        ' Dequeues the invoice and the remission so only the credit note and the delivery note are
        ' consulted.
        Sql("UPDATE VENTASDE SET ENCOLADO = 0 UPDATE REMISIONDE SET ENCOLADO = 0")
        Documentos("{" & Respuesta(CdcNotaCredito, "VERIFICADO", 80) & "," & Respuesta(CdcNotaEntrega, "VERIFICADO", 81) & "}")
        Using ventana = Abrir(60)
            Iniciar(ventana)
            Assert.True(Esperar(Function() Lotes(ventana) = 1))
            Assert.Equal({"APROBADO", "APROBADO"}, Sql("SELECT ESTADOSET FROM DEVOLUCIONDE UNION ALL SELECT ESTADOSET FROM VENTASENTREGADE"))
            Dim correos = Buzon()
            Assert.Equal(2, correos.Length)
            For Each cdc In {CdcNotaCredito, CdcNotaEntrega}
                ' Single fails if no mail, or more than one mail, carries this voucher's XML.
                Dim correo = correos.Single(Function(c) c.Contains("filename=XML_" & cdc & ".xml"))
                Assert.Contains("To: juan@cliente.com.py", correo)
                Assert.Contains("filename=Reporte_", correo)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub LaCuentaRegresivaBajaYCadaIntervaloCorreUnLote()
        CargarComprobantes()
        Documentos("{}")
        Using ventana = Abrir(3)
            Iniciar(ventana)
            Assert.True(Esperar(Function() Lotes(ventana) = 1))
            ' Los segundos que muestra la cuenta entre el primer lote y el segundo, sin suponer cuánto
            ' dura un lote: mientras corre, la cuenta sigue y no se muestra.
            Dim contador = Control(Of Label)(ventana, "lblcontador")
            Dim cuenta As New List(Of Integer)
            Assert.True(Esperar(Function()
                                    Dim n As Integer
                                    ' Records a reading only between the first and second batch,
                                    ' skips the non-numeric Ejecutando text, and ignores repeats
                                    ' of the last value, so a countdown seen as 3, 3, 2, 1 is kept
                                    ' as 3, 2, 1.
                                    If Lotes(ventana) = 1 AndAlso Integer.TryParse(contador.Text.Replace(" Segundos", ""), n) AndAlso (cuenta.Count = 0 OrElse cuenta.Last() <> n) Then cuenta.Add(n)
                                    Return Lotes(ventana) = 2
                                End Function))
            Assert.NotEmpty(cuenta)
            ' Compares each reading with the next, so 3, 2, 1 yields pairs (3,2) and (2,1), both
            ' falling; the list is shown if this fails.
            Assert.True(cuenta.Zip(cuenta.Skip(1), Function(a, b) a > b).All(Function(baja) baja), String.Join(", ", cuenta))
        End Using
    End Sub

    <Fact>
    Public Sub DetenerCancelaElLoteEntreComprobantesYReiniciaLaCuenta()
        CargarComprobantes()
        ' Un archivo de documentos grande hace que cada consulta tarde, y el lote dure unos segundos.
        Documentos("{" & String.Join(",", Enumerable.Range(1, 20000).Select(Function(i) Respuesta("Y" & i, "EN PROCESO", i))) & "}")
        ' Queues 200 extra sales with keys 100 to 299, so a full pass would take long enough to
        ' stop in mid-batch.
        Sql(String.Concat(Enumerable.Range(100, 200).Select(Function(i) "INSERT INTO VENTASDE (CODVENTA, CDC, ENCOLADO) VALUES (" & i & ", 'X" & i & "', 1) ")))
        Using ventana = Abrir(60)
            Iniciar(ventana)
            ' Stopping only once the label reads Ejecutando makes sure a batch is running.
            Assert.True(Esperar(Function() Control(Of Label)(ventana, "lblcontador").Text = "Ejecutando"))
            Detener(ventana)
            Assert.True(Esperar(Function() Log(ventana).Contains("OPERACION CANCELADA")))
            Assert.True(Esperar(Function() Lotes(ventana) = 1))
            ' Staying under 204 consultations shows the stop cut the batch short instead of
            ' letting it consult every queued voucher.
            Assert.True(Regex.Matches(Log(ventana), "Iniciando Consulta").Count < 204)
            ' After cancelling, the countdown returns to the full 60 seconds.
            Assert.Equal("60 Segundos", Control(Of Label)(ventana, "lblcontador").Text)
            Assert.True(Control(Of Button)(ventana, "btniniciarprocesos").Enabled)
            Assert.False(Control(Of Button)(ventana, "btndetenerprocesos").Enabled)

            ' Al iniciar de nuevo, el lote corre enseguida y no al terminar el intervalo.
            Iniciar(ventana)
            ' A second start within 5 seconds, far below the 60-second interval, shows the batch
            ' runs right away.
            Assert.True(Esperar(Function() Regex.Matches(Log(ventana), "Inicio del Proceso").Count = 2, 5))
            Detener(ventana)
        End Using
    End Sub

    <Fact>
    Public Sub CadaBotonLimpiarVaciaSuLog()
        Using ventana = Abrir(60)
            Control(Of TextBox)(ventana, "LOGENVIO").Text = "envio"
            Control(Of TextBox)(ventana, "LOGCONSULTA").Text = "consulta"
            ventana.Controls("btnlimpiarenvio").Select()
            CType(ventana.Controls("btnlimpiarenvio"), Button).PerformClick()
            Assert.Equal("", Control(Of TextBox)(ventana, "LOGENVIO").Text)
            ' Clearing the send log leaves the consultation log untouched.
            Assert.Equal("consulta", Log(ventana))
            CType(ventana.Controls("btnlimpiarconsulta"), Button).PerformClick()
            Assert.Equal("", Log(ventana))
        End Using
    End Sub

    <Fact>
    Public Sub ResponderNoNoIniciaNiDetiene()
        CargarComprobantes()
        Documentos("{}")
        Using ventana = Abrir(60)
            Iniciar(ventana, DialogResult.No)
            ' The condition is never true, so this only pauses 2 seconds to give a wrongly started
            ' batch time to log.
            Esperar(Function() False, 2)
            Assert.Equal("", Log(ventana))
            Assert.True(Control(Of Button)(ventana, "btniniciarprocesos").Enabled)

            Iniciar(ventana)
            Assert.True(Esperar(Function() Lotes(ventana) = 1))
            Detener(ventana, DialogResult.No)
            ' Answering No keeps the process running, so the stop button stays enabled.
            Assert.True(Control(Of Button)(ventana, "btndetenerprocesos").Enabled)
            ' Reaching 57 within 5 seconds shows the countdown kept going after the refused stop.
            Assert.True(Esperar(Function() Control(Of Label)(ventana, "lblcontador").Text = "57 Segundos", 5))
            Detener(ventana)
        End Using
    End Sub

End Class
