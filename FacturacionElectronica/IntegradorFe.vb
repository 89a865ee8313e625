' A Windows Forms window that polls pending electronic invoicing receipts on a schedule once
' started. A one-second timer counts down the seconds between sessions: the first tick starts a
' run at once, and later runs start when the counter reaches the interval, never while a run is
' active. Each run works on a background task. It fetches pending receipts from the database,
' queries each one through the API service and appends the responses to the query log, then resets
' the countdown label and stamps the last execution time. The stop button halts the timer and
' cancels the run's token, which is checked before each receipt.
Imports System.Data.SqlClient
Imports System.Threading
Imports Funcion
Imports Newtonsoft.Json
Imports RetrievierDalnolixFe

Public Class IntegradorFe
    Public CorrerProceso As Boolean
    Public iterador As Integer
    Public intervalo As Integer
    Public MovimientoFactura As String
    Public MovimientoNotaCredito As String
    Public MovimientoRemision As String
    Public funcion As Funcion.Funcion

    Dim apiService As ApiService2
    Dim intervaloentresesiones As Integer
    Dim intervaloentrefacturas As Integer
    Dim cts As CancellationTokenSource
    ''' <summary>
    ''' Set to True by StartProcess and cleared in the background task's Finally block; while it is
    ''' True, ticks neither update the countdown nor start a run.
    ''' </summary>
    Private isRunning As Boolean = False
    ''' <summary>
    ''' Makes the first tick after starting run at once; the stop button sets it back to True so a
    ''' restart also runs at once.
    ''' </summary>
    Dim firstRun As Boolean = True

    Public Sub New(intervalo As Integer, intervaloentresesiones As Integer)
        Try
            InitializeComponent() 'Llama al método que inicializa los componentes del formulario
            'INICIAR LOS OBJETOS
            'INICIALIZAR EL INTERVALO ENTRE PROCESOS
            Me.intervalo = intervalo
            CorrerProceso = False
            iterador = 0
            funcion = New Funcion.Funcion()
            MovimientoFactura = "Factura"
            MovimientoNotaCredito = "NotaCredito"
            MovimientoRemision = "NotaRemision"
            apiService = New ApiService2()
            intervaloentrefacturas = funcion.obtenerIntervalo()
            Me.intervaloentresesiones = intervaloentresesiones
        Catch ex As Exception
            ' Recreated here so the constructor's error can still be written to the log file even
            ' if setup failed before funcion existed.
            funcion = New Funcion.Funcion()
            mensaje("(exex)(integradorfe) exploto en el constructor: " & vbCrLf & ex.ToString)
        End Try
    End Sub


    Public Sub mensaje(ByVal mensaje As String)
        funcion.escribirenarchivo(mensaje, "JsonLogsito.txt")
    End Sub

    Private Sub IntegradorFe_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' One tick per second, so iterador counts seconds toward intervaloentresesiones.
        TimerProceso.Interval = 1000
        lblintervalo.Text = "Intérvalo entre Procesos: " & intervaloentresesiones & " Segundos"
        lblcontador.Text = intervaloentresesiones & " Segundos"
        btndetenerprocesos.Enabled = False
    End Sub

    Private Sub TimerProceso_Tick(sender As Object, e As EventArgs) Handles TimerProceso.Tick
        If firstRun AndAlso Not isRunning Then
            firstRun = False
            StartProcess() ' Run the first process immediately
        Else
            ' iterador keeps growing during a run, but the label is only refreshed when idle.
            ' Example: with 60 seconds, after 15 idle ticks the label reads 45 Segundos.
            iterador += 1

            If Not isRunning Then
                lblcontador.Text = (intervaloentresesiones - iterador) & " Segundos"
            End If

            ' If a run outlasts the interval, iterador is already past it, so the first tick after
            ' the run ends starts the next one at once.
            If iterador >= intervaloentresesiones AndAlso Not isRunning Then
                StartProcess()
                iterador = 0 ' Reset iterador after starting process
            End If
        End If
    End Sub

    Private Sub StartProcess()
        ' Set the label to "Running"
        lblcontador.Text = "Ejecutando"
        If isRunning Then Return ' If already running, do nothing
        isRunning = True
        ' A new source per run; the stop button cancels whichever one was created last.
        cts = New CancellationTokenSource
        Task.Run(Async Sub()
                     Try
                         ' Cancellation noticed in the receipt loop is handled inside
                         ' ProcesoConsulta, so a cancelled run still reaches cerarcontador below.
                         Await ProcesoConsulta(cts.Token)
                         ' cerarcontador touches a label, so it is queued on the UI thread.
                         Me.BeginInvoke(Sub() cerarcontador())
                     Catch ex As OperationCanceledException
                         MessageBox.Show("El proceso fue cancelado.")
                     Catch ex As Exception
                         MessageBox.Show($"Error: {ex.Message}")
                     Finally
                         ' Reset the process status
                         isRunning = False
                     End Try
                 End Sub)
    End Sub
    Public Sub cerarcontador()
        'colocar el texto del label
        lblcontador.Text = intervaloentresesiones & " Segundos"
        ' The UPDATE has no WHERE clause, so it stamps every row with the server time.
        funcion.ExecuteNonQuery("UPDATE ACTUALIZADORESTADOSET SET ULTIMAEJECUCION = GETDATE()")
    End Sub
    '================ METODILLOS PARA EL LOG ====================
    Public Sub ProcesoEnvio()
        Dim texto As String = $"<- Envio de Comprobante ->"
        AgregarTextoLogEnvio(texto)
    End Sub
    'RECUPERAR COMPROBANTES SIN RESPUESTA
    Public Async Function ProcesoConsulta(ByVal token As CancellationToken) As Task
        ' Server time is read from the database and shown in the header line of this batch.
        Dim fechaservidor As String = funcion.ExecuteScalar("SELECT CAST(GETDATE() AS DATETIME)")
        Dim texto As String = "<<<<<<--- Inicio del Proceso de Consulta de Comprobantes (" & fechaservidor & ")--->>>>>>"
        AgregarTextoLogConsulta(texto)
        Dim ds As DataTable = recuperarComprobantesPendientesDeRespuesta()
        Dim cancelada As Boolean = False

        ' A failed fetch yields Nothing and an empty table yields no rows; either way only the
        ' closing banner is logged.
        If ds IsNot Nothing Then
            Dim tipoDeComprobante As String = ""
            Dim nroComprobante As String = ""
            Dim cdc As String = ""

            For i = 0 To ds.Rows.Count - 1

                Try
                    ' Checked before each receipt. On cancel, the remaining rows are skipped, but
                    ' the batch-finished banner below is still written.
                    token.ThrowIfCancellationRequested()
                Catch ex As Exception
                    cancelada = True
                    texto = ""
                    AgregarTextoLogConsulta(texto)
                    AgregarTextoLogConsulta($"           --->>>OPERACION CANCELADA<<<---")
                    Exit For
                End Try

                If cancelada = True Then
                    Exit For
                End If
                tipoDeComprobante = ds.Rows(i).Item("TIPOCOMPROBANTE")
                nroComprobante = ds.Rows(i).Item("CODGIO")
                cdc = ds.Rows(i).Item("CDC")
                ' Receipts are queried one at a time; each call is awaited before the next row is
                ' read.
                Dim respuesta As String = Await apiService.consultarComprobantes(tipoDeComprobante, nroComprobante, cdc)
                ' Queued on the UI thread without waiting, so the loop moves on to the next
                ' receipt straight away.
                Me.BeginInvoke(Sub() AgregarTextoLogConsulta(respuesta))
            Next
        End If
        texto = ""
        AgregarTextoLogConsulta(texto)
        texto = $"            --->>>LOTE CONCLUIDO<<<---"
        AgregarTextoLogConsulta(texto)

        texto = ""
        AgregarTextoLogConsulta(texto)
    End Function
    Public Function recuperarComprobantesPendientesDeRespuesta() As DataTable
        Try
            Return funcion.obtenercomprobantespendientesderespuesta()
        Catch ex As Exception
            ' Any error while fetching is logged and turned into Nothing.
            AgregarTextoLogConsulta("(Explotó) Error al recuperar los comprobantes pendientes: " & ex.Message)
            Return Nothing
        End Try
    End Function
    Private Sub AgregarTextoLogConsulta(ByVal texto As String)
        ' Verificar si se requiere Invoke (si el proceso está en otro hilo)
        If LOGCONSULTA.InvokeRequired Then
            LOGCONSULTA.Invoke(New Action(Of String)(AddressOf AgregarTextoLogConsulta), New Object() {texto})
        Else
            LOGCONSULTA.AppendText(texto & Environment.NewLine)
            ' Moving the caret to the end before scrolling keeps the newest line visible.
            LOGCONSULTA.SelectionStart = LOGCONSULTA.Text.Length
            LOGCONSULTA.ScrollToCaret()
        End If
    End Sub
    ''' <summary>
    ''' Unlike the query log, this has no Invoke check, so it must be called on the UI thread.
    ''' </summary>
    Private Sub AgregarTextoLogEnvio(ByVal texto As String)
        LOGENVIO.AppendText(texto & Environment.NewLine)
        LOGENVIO.SelectionStart = LOGENVIO.Text.Length
        LOGENVIO.ScrollToCaret()
    End Sub
    Private Sub btniniciarprocesos_Click(sender As Object, e As EventArgs) Handles btniniciarprocesos.Click
        Dim result As DialogResult = MessageBox.Show("Desea Iniciar el Proceso Automático?", "Integrador de Facturación Electrónica", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
        If result = DialogResult.Yes Then
            btniniciarprocesos.Enabled = False
            btndetenerprocesos.Enabled = True
            ' Only the timer starts here; with firstRun True, the first run begins on the next
            ' tick, about a second later.
            TimerProceso.Start()
        Else

        End If
    End Sub

    Private Sub btndetenerprocesos_Click(sender As Object, e As EventArgs) Handles btndetenerprocesos.Click
        Dim result As DialogResult = MessageBox.Show("Desea Detener el Proceso Automático?", "Integrador de Facturación Electrónica", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
        If result = DialogResult.Yes Then
            btniniciarprocesos.Enabled = True
            btndetenerprocesos.Enabled = False
            TimerProceso.Stop()
            iterador = 0 ' Reset iterador when the process stops
            ' The current run notices this before its next receipt and ends with the cancellation
            ' banner.
            cts.Cancel()
            firstRun = True
            lblcontador.Text = intervaloentresesiones & " Segundos" ' Update the label to display the interval in seconds
        Else

        End If


    End Sub

    Private Sub btnlimpiarenvio_Click(sender As Object, e As EventArgs) Handles btnlimpiarenvio.Click
        LOGENVIO.Text = ""
    End Sub

    Private Sub btnlimpiarconsulta_Click(sender As Object, e As EventArgs) Handles btnlimpiarconsulta.Click
        LOGCONSULTA.Text = ""
    End Sub

End Class
