/*
 * Checks electronic document codes against a remote web service and copies the result into the
 * local sales tables. The constructor reads a base URL and a method path from CONFIGURACIONDE and
 * joins them into uri. consultarComprobantes appends a code to that uri, sends a GET, and reads
 * the JSON into ResponseConsulta. On VERIFICADO or RECHAZADO it passes the reply to
 * actualizarestadoaprobado or actualizarestadorechazado, which update the row for the document
 * type; approval also sends an email. Each step appends a line to a text log that is returned to
 * the caller, and setup messages go to JsonLogsito.txt.
 */
using Funcion;
using Newtonsoft.Json;
using System;
using System.Net.Http;
using System.Threading.Tasks;
using EnviodeCorreos;

namespace RetrievierDalnolixFe
{
    public class ApiService2
    {
        /// <summary>
        /// Base URL plus method path; each query appends its code to this prefix.
        /// </summary>
        private String uri;
        /// <summary>
        /// Created on the first query and reused by later queries on this instance.
        /// </summary>
        private HttpClient httpClient;
        private Funcion.Funcion funcion;
        private String urlmetodo;
        private String url;
        private EnviodeCorreos.EnvioCorreo enviocorreo;
        public ApiService2() {
            try
            {
                funcion = new Funcion.Funcion();
                mensaje("(apiser) iniciando el constructor");
                mensaje("(apiser) ejecutando consultas para recuperar urls...");
                url = funcion.ExecuteScalar("SELECT FAC_URL FROM CONFIGURACIONDE");
                mensaje("(apiser) ejecutando consultas para recuperar urlmetodo...");
                urlmetodo = funcion.ExecuteScalar("SELECT DIRECCIONCDC FROM CONFIGURACIONDE");
                uri = url + urlmetodo;
                enviocorreo = new EnviodeCorreos.EnvioCorreo();
                mensaje("Urls recuperados exitosamente (apiser): " + Environment.NewLine + "Url = " + url.ToString() + Environment.NewLine + "UrlMetodo = " + urlmetodo.ToString());
                mensaje("saliendo del constructor del (apiser): ");
            }
            catch (Exception ex) {
                // Creates funcion again so that mensaje has an instance to write through.
                funcion = new Funcion.Funcion();
                mensaje("(exex) exploto en el constructor del (apiser) error: " + ex.ToString());
            }
        }
        /// <summary>
        /// Appends the text to JsonLogsito.txt through funcion, so it needs a non-null funcion.
        /// </summary>
        public void mensaje(String mensaje) {
            funcion.escribirenarchivo(mensaje, "JsonLogsito.txt");
        }

        /// <summary>
        /// Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. O'Brien
        /// becomes O''Brien. A null input returns null, and concatenating null into '...' gives an
        /// empty literal.
        /// </summary>
        private static String sqlTexto(String valor)
        {
            return valor == null ? null : valor.Replace("'", "''");
        }

        /// <summary>
        /// Returns a log whose lines each start with a newline. Any exception is caught and added
        /// as an "(Explotó)" line, including a null estadoFactura or tipocomprobante. States other
        /// than VERIFICADO and RECHAZADO change nothing and leave only the opening line.
        /// </summary>
        public async Task<String> consultarComprobantes(String tipocomprobante, int codigo, String cdc)
        {
           String retorno = "";
            try
            {
                // The code is appended directly: if uri ends in "/consulta/" and cdc is "123", the
                // GET goes to ".../consulta/123".
                String url = uri + cdc;
                funcion.escribirenarchivo("Url de la consulta: " + url, "JsonLogsito.txt");
                // Realiza la solicitud GET
                HttpClient client = httpClient ?? (httpClient = new HttpClient());
                retorno = (retorno + System.Environment.NewLine + "Iniciando Consulta del Comprobante (" + tipocomprobante + "): " + codigo.ToString());
                // Any non-success status, such as 404, takes the else branch: nothing is updated
                // and the code is reported as missing.
                HttpResponseMessage response = await client.GetAsync(url);

                if (response.IsSuccessStatusCode)
                {
                    string jsonResponse = await response.Content.ReadAsStringAsync();
                    ResponseConsulta apiResponse = JsonConvert.DeserializeObject<ResponseConsulta>(jsonResponse);
                    // The string comparison is case-sensitive, so "verificado" matches neither
                    // branch.
                    if (apiResponse.estadoFactura.Equals("VERIFICADO"))
                    {
                        retorno = (retorno + System.Environment.NewLine + "(200) Respuesta Recibida: Comprobante " + apiResponse.estadoFactura);
                        // The returned email result is added to the log before the approval line.
                        retorno += actualizarestadoaprobado(tipocomprobante, codigo, apiResponse.mensaje, apiResponse.operationid, apiResponse.xml, cdc);
                        Console.WriteLine("Comprobante actualizado Aprobada ("+tipocomprobante+"): " + codigo.ToString());
                        retorno = (retorno + System.Environment.NewLine + "Comprobante actualizado Aprobada (" + tipocomprobante + "): " + codigo.ToString());
                    }else
                    if (apiResponse.estadoFactura.Equals("RECHAZADO"))
                    {
                        retorno = (retorno + System.Environment.NewLine + "(200) Respuesta Recibida: Comprobante " + apiResponse.estadoFactura);
                        actualizarestadorechazado(tipocomprobante, codigo, apiResponse.mensaje, apiResponse.operationid, apiResponse.xml);
                        Console.WriteLine("Comprobante actualizado Rechazado (" + tipocomprobante + "): " + codigo.ToString());
                        retorno = (retorno + System.Environment.NewLine + "Comprobante actualizado Rechazado (" + tipocomprobante + "): " + codigo.ToString());
                    }
                }
                else {
                    Console.WriteLine("CDC No existe (" + tipocomprobante + "):" + cdc);
                    retorno = (retorno + System.Environment.NewLine + "(<>200) Error en la consulta del comprobante (" + tipocomprobante + "):" + codigo.ToString());
                }
            }
            catch (Exception)
            {
                retorno = (retorno + System.Environment.NewLine + "(Explotó) Error al consultar el comprobante (" + tipocomprobante + "): " + codigo.ToString() + System.Environment.NewLine + "Con CDC: " + cdc);
            }
            finally
            {
         
            }
            return retorno;
        }
        /// <summary>
        /// Sets the row keyed by codigo to APROBADO, stores the operation id in both ID_OPERACION
        /// and numerolote, clears MENSAJESET, and sends the email for that document type. Returns a
        /// newline plus the email result. For an unknown type it returns "" and touches nothing.
        /// </summary>
        public String actualizarestadoaprobado(String tipocomprobante, decimal codigo, String mensaje, decimal operationid, String xml, String cdc)
        {
            var p = "";
            if (tipocomprobante.Equals("FACTURA"))
            {
                // The update runs before the email, so the row is already marked approved if
                // sending the email then throws.
                p = "UPDATE VENTASDE SET ESTADOSET = 'APROBADO', ID_OPERACION = " + operationid.ToString() + ", ENCOLADO = 0, MENSAJESET = NULL, XML_FIRMADO = '" + sqlTexto(xml) + "',numerolote = '" + operationid.ToString() + "' WHERE CODVENTA = " + codigo.ToString();
                funcion.ExecuteNonQuery(p);
                return System.Environment.NewLine + enviocorreo.enviarcorreoVentas(cdc);
            }
            else
                if (tipocomprobante.Equals("NOTACREDITO"))
            {
                p = "UPDATE DEVOLUCIONDE SET ESTADOSET = 'APROBADO', ID_OPERACION = " + operationid.ToString() + ", ENCOLADO = 0, MENSAJESET = NULL, XML_FIRMADO = '" + sqlTexto(xml) + "',numerolote = '" + operationid.ToString() + "' WHERE CODDEVOLUCION = " + codigo.ToString();
                funcion.ExecuteNonQuery(p);
                return System.Environment.NewLine + enviocorreo.enviarcorreoDevolucion(cdc);
            }
            else if (tipocomprobante.Equals("REMISION"))
            {
                p = "UPDATE REMISIONDE SET ESTADOSET = 'APROBADO', ID_OPERACION = " + operationid.ToString() + ", ENCOLADO = 0, MENSAJESET = NULL, XML_FIRMADO = '" + sqlTexto(xml) + "',numerolote = '" + operationid.ToString() + "' WHERE CODREMISION = " + codigo.ToString();
                funcion.ExecuteNonQuery(p);
                return System.Environment.NewLine + enviocorreo.enviarcorreoRemisionElectronica(cdc);
            }
            else if (tipocomprobante.Equals("NOTAENTREGA"))
            {
                p = "UPDATE VENTASENTREGADE SET ESTADOSET = 'APROBADO', ID_OPERACION = " + operationid.ToString() + ", ENCOLADO = 0, MENSAJESET = NULL, XML_FIRMADO = '" + sqlTexto(xml) + "',numerolote = '" + operationid.ToString() + "' WHERE CODENTREGA = " + codigo.ToString();
                funcion.ExecuteNonQuery(p);
                // NOTAENTREGA uses the same email routine as REMISION.
                return System.Environment.NewLine + enviocorreo.enviarcorreoRemisionElectronica(cdc);
            }
            else {
                return "";            
            }
      }
        /// <summary>
        /// Mirrors the approval update with RECHAZADO. It does not touch numerolote and sends no
        /// email. FACTURA and NOTACREDITO clear MENSAJESET, while REMISION and NOTAENTREGA store
        /// the service's mensaje there. An unknown type does nothing.
        /// </summary>
        public void actualizarestadorechazado(String tipocomprobante, decimal codigo, String mensaje, decimal operationid, String xml)
        {
            var p = "";
            if (tipocomprobante.Equals("FACTURA"))
            {
                p = "UPDATE VENTASDE SET ESTADOSET = 'RECHAZADO', ID_OPERACION = " + operationid.ToString() + ", ENCOLADO = 0, MENSAJESET = NULL, XML_FIRMADO = '" + sqlTexto(xml) + "' WHERE CODVENTA = " + codigo.ToString();
                funcion.ExecuteNonQuery(p);
            }
            else
                if (tipocomprobante.Equals("NOTACREDITO"))
            {
                p = "UPDATE DEVOLUCIONDE SET ESTADOSET = 'RECHAZADO', ID_OPERACION = " + operationid.ToString() + ", ENCOLADO = 0, MENSAJESET = NULL, XML_FIRMADO = '" + sqlTexto(xml) + "' WHERE CODDEVOLUCION = " + codigo.ToString();
                funcion.ExecuteNonQuery(p);
            }
            else if (tipocomprobante.Equals("REMISION"))
            {
                // The mensaje text is quoted through sqlTexto like the xml.
                p = "UPDATE REMISIONDE SET ESTADOSET = 'RECHAZADO', ID_OPERACION = " + operationid.ToString() + ", ENCOLADO = 0, MENSAJESET = '" + sqlTexto(mensaje) + "', XML_FIRMADO = '" + sqlTexto(xml) + "' WHERE CODREMISION = " + codigo.ToString();
                funcion.ExecuteNonQuery(p);
            }
            else if (tipocomprobante.Equals("NOTAENTREGA"))
            {
                p = "UPDATE VENTASENTREGADE SET ESTADOSET = 'RECHAZADO', ID_OPERACION = " + operationid.ToString() + ", ENCOLADO = 0, MENSAJESET = '" + sqlTexto(mensaje) + "', XML_FIRMADO = '" + sqlTexto(xml) + "' WHERE CODENTREGA = " + codigo.ToString();
                funcion.ExecuteNonQuery(p);
            }
        }

    }

    /// <summary>
    /// Json.NET fills these properties by matching JSON names, ignoring case by default. Only
    /// estadoFactura, mensaje, operationid and xml are read in this code.
    /// </summary>
    public class ResponseConsulta
    {
        public String id { get; set; }
        public String emisorid { get; set; }
        public decimal tipodocumentocod { get; set; }
        public decimal protocoloAutorizacion { get; set; }
        public String tipodocumentodesc { get; set; }
        public String cdc { get; set; }
        public String estadoFactura { get; set; }
        public String fecha { get; set; }
        public String fechaautorizacion { get; set; }
        public String rucreceptor { get; set; }
        public String razonsocialreceptor { get; set; }
        public String nrodocumento { get; set; }
        public decimal monto { get; set; }
        public String xml { get; set; }
        /// <summary>
        /// Declared as decimal, so a non-numeric JSON value makes deserialization throw, and
        /// consultarComprobantes logs that as an error.
        /// </summary>
        public decimal operationid { get; set; }
        public String emailenviode { get; set; }
        public String emailenviodeestado { get; set; }
        public String mensaje { get; set; }
        public String montoformat { get; set; }
    }
}
