using Emailer;
using EmailerMailKit;
using MimeKit;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Pruebas
{
    /// <summary>
    /// Correo contra el servidor SMTP de la máquina (aiosmtpd), que deja cada mensaje en el maildir.
    /// </summary>
    public class CorreoPruebas
    {
        /// <summary>
        /// The maildir root comes from the TRABAJO environment variable, with a fixed folder as the
        /// fallback. Messages are read from its maildir/new subfolder.
        /// </summary>
        static readonly string Trabajo = Environment.GetEnvironmentVariable("TRABAJO") ?? "/tmp/facturacion";
        static readonly string Buzon = Path.Combine(Trabajo, "maildir", "new");

        /// <summary>
        /// Keeps every line passed to Escribir so the async test can check what was logged.
        /// </summary>
        class Registro : ILog
        {
            public List<string> Lineas = new List<string>();
            public void Escribir(string texto) { Lineas.Add(texto); }
        }

        public CorreoPruebas()
        {
            foreach (var f in Directory.GetFiles(Buzon)) File.Delete(f);
        }

        static ConfiguracionCorreo Configuracion(int puerto = 8025) => new ConfiguracionCorreo
        {
            host = "127.0.0.1", puerto = puerto, CredencialMail = "", CredencialPassword = "", CorreoDeEnvio = "ventas@empresa.com.py"
        };

        static string Archivo(string nombre, string texto)
        {
            var ruta = Path.Combine(Path.GetTempPath(), nombre);
            File.WriteAllText(ruta, texto);
            return ruta;
        }

        static MimeMessage Recibido(int cantidad = 1)
        {
            // Waits up to 10 seconds (100 tries of 100 ms) for at least cantidad files, then
            // requires exactly one file. A test that sends twice must clear the folder between
            // sends.
            for (int i = 0; i < 100 && Directory.GetFiles(Buzon).Length < cantidad; i++) Thread.Sleep(100);
            return MimeMessage.Load(Assert.Single(Directory.GetFiles(Buzon)));
        }

        [Fact]
        public void EnviarEntregaDireccionesAdjuntosEImagenes()
        {
            var png = Path.Combine(Path.GetTempPath(), "logo.png");
            using (var bmp = new Bitmap(4, 4)) bmp.Save(png, ImageFormat.Png);
            var adjuntos = new[] { Archivo("factura.pdf", "kude"), Archivo("factura.xml", "<rDE/>") };
            var correo = new Correo
            {
                Destinatario = "juan@cliente.com.py,ana@cliente.com.py", CC = new[] { "copia@empresa.com.py", "" }, BCC = new[] { "oculta@empresa.com.py" },
                Asunto = "Factura", Adjuntos = adjuntos
            };
            // Uses each AddEmbeddedImage overload once, with bytes, a file path and an Image. Each
            // returned cid goes into an img tag and is later matched against the Content-Id of the
            // stored parts. Both lists are sorted first, so part order does not matter.
            var cids = new[] { correo.AddEmbeddedImage(File.ReadAllBytes(png), "logo"), correo.AddEmbeddedImage(png), correo.AddEmbeddedImage(Image.FromFile(png)) };
            correo.Body = "<p>Hola</p>" + string.Concat(cids.Select(c => "<img src='" + c + "'/>"));
            string log = "";

            // The final true asks Enviar to delete the attachment files, and the assertions that
            // follow check this once the send returns.
            Assert.Equal("Correo Enviado Correctamente!!", correo.Enviar(Configuracion(), ref log, true));

            Assert.Contains("Mensaje enviado a juan@cliente.com.py,ana@cliente.com.py", log);
            Assert.All(adjuntos, a => Assert.False(File.Exists(a)));
            var m = Recibido();
            Assert.Equal(new[] { "juan@cliente.com.py", "ana@cliente.com.py" }, m.To.Mailboxes.Select(x => x.Address));
            Assert.Equal("copia@empresa.com.py", m.Cc.Mailboxes.Single().Address);
            Assert.Contains("oculta@empresa.com.py", m.Headers["X-RcptTo"]);
            Assert.Equal("ventas@empresa.com.py", m.From.Mailboxes.Single().Address);
            Assert.Equal(new[] { "factura.pdf", "factura.xml" }, m.Attachments.Select(a => a.ContentDisposition.FileName));
            Assert.Equal("<rDE/>", ((TextPart)m.Attachments.Last()).Text);
            Assert.Contains("<p>Hola</p>", m.HtmlBody);
            var incrustadas = m.BodyParts.OfType<MimePart>().Where(p => p.ContentId != null).Select(p => "cid:" + p.ContentId).ToList();
            Assert.Equal(cids.OrderBy(c => c), incrustadas.OrderBy(c => c));
        }

        [Fact]
        public void EnviarSinLogTambienEnviaYBorraLosAdjuntos()
        {
            var adjunto = Archivo("nota.pdf", "kude");
            var correo = new Correo { Destinatario = "juan@cliente.com.py", CC = new[] { "" }, BCC = new[] { "" }, Asunto = "Nota", Body = "<p>Nota</p>", Adjuntos = new[] { adjunto } };

            // The overload without a log returns the same success text with a newline in front.
            Assert.Equal(Environment.NewLine + "Correo Enviado Correctamente!!", correo.Enviar(Configuracion(), true));

            Assert.False(File.Exists(adjunto));
            Assert.Equal("nota.pdf", Recibido().Attachments.Single().ContentDisposition.FileName);
        }

        [Fact]
        public void SinEliminarAdjuntosLosArchivosQuedanYSinAdjuntosTambienSeEnvia()
        {
            var adjunto = Archivo("queda.pdf", "kude");
            var correo = new Correo { Destinatario = "juan@cliente.com.py", Asunto = "Queda", Body = "<p>Queda</p>", Adjuntos = new[] { adjunto } };
            string log = "";

            Assert.Equal("Correo Enviado Correctamente!!", correo.Enviar(Configuracion(), ref log, false));
            Assert.Equal(Environment.NewLine + "Correo Enviado Correctamente!!", correo.Enviar(Configuracion(), false));
            Assert.True(File.Exists(adjunto));
            correo.Adjuntos = null;
            // With Adjuntos null, sending must still succeed through both overloads.
            Assert.Equal("Correo Enviado Correctamente!!", correo.Enviar(Configuracion(), ref log, true));
            Assert.Equal(Environment.NewLine + "Correo Enviado Correctamente!!", correo.Enviar(Configuracion(), true));
        }

        [Fact]
        public void UnEnvioFallidoOUnaConfiguracionNulaSeInforman()
        {
            var adjunto = Archivo("fallido.pdf", "kude");
            var correo = new Correo { Destinatario = "juan@cliente.com.py", Asunto = "X", Body = "x", Adjuntos = new[] { adjunto } };
            string log = "";

            // Nothing listens on port 1, so the send fails. The attachment must still be gone
            // afterwards. A null configuration then gives a different message from each overload.
            Assert.StartsWith(Environment.NewLine + "Error al enviar el Mail: ", correo.Enviar(Configuracion(puerto: 1), ref log, true));
            Assert.False(File.Exists(adjunto));
            Assert.Equal("Los atrivutos del correo fueron nulos.", correo.Enviar(null, ref log, true));
            Assert.Equal(Environment.NewLine + "Los atributos del mail fueron nulos...", correo.Enviar(null, true));
        }

        [Fact]
        public void EnviarAsyncPideElAcuseDeReciboCuandoSeLoPide()
        {
            var adjunto = Archivo("acuse.pdf", "kude");
            var registro = new Registro();
            var correo = new Correo
            {
                Destinatario = "juan@cliente.com.py", CC = new[] { "" }, BCC = new[] { "" }, Asunto = "Acuse", Body = "<p>Acuse</p>",
                Adjuntos = new[] { adjunto }, AcuseDeRecibo = "acuses@empresa.com.py"
            };

            // The final true asks for a Disposition-Notification-To header carrying the
            // AcuseDeRecibo address.
            correo.EnviarAsync(Configuracion(), registro, 10000, true, true).Wait();

            var m = Recibido();
            Assert.Equal("acuses@empresa.com.py", m.Headers[HeaderId.DispositionNotificationTo]);
            // Allows up to 5 seconds (50 × 100 ms) after the task completes for the attachment
            // file to disappear.
            for (int i = 0; i < 50 && File.Exists(adjunto); i++) Thread.Sleep(100);
            Assert.False(File.Exists(adjunto));
            Assert.Contains("Mensaje enviado a juan@cliente.com.py", registro.Lineas);

            // La otra sobrecarga nunca pide el acuse, aunque AcuseDeRecibo tenga una dirección.
            foreach (var f in Directory.GetFiles(Buzon)) File.Delete(f);
            correo.Adjuntos = new string[0];
            correo.EnviarAsync(Configuracion(), registro, 10000, true).Wait();
            Assert.Null(Recibido().Headers[HeaderId.DispositionNotificationTo]);
        }
    }
}
