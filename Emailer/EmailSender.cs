/*
 * Sends an HTML message through MailKit. Armar builds the MimeMessage from the recipients, body,
 * inline images and attachment files. Conectar connects to the host and port read from the
 * System.Net.Mail.SmtpClient given to the constructor and logs in with its credentials, and then
 * SendEmail or SendEmailAsync sends and disconnects. That System.Net.Mail client only supplies
 * settings and sends nothing itself. Each send opens and disposes its own MailKit connection, so
 * an EmailSender holds no connection between sends. EmailManager chooses whether a send action
 * runs on the caller's thread or on the thread pool.
 */
using MailKit.Net.Smtp;
using MailKit.Security;
using MimeKit;
using System;
using System.Collections;
using System.IO;
using System.Net;
using System.Threading.Tasks;

namespace EmailerMailKit
{
    public interface ILog
    {
        void Escribir(string texto);
    }

    public static class EmailManager
    {
        /// <summary>
        /// Runs the send at once when esperar is true; otherwise on a pool thread.
        /// </summary>
        public static void send_mail(Action accion, bool esperar)
        {
            // With esperar false the Task is not kept, so the caller cannot wait for the send or
            // see its exceptions.
            if (esperar)
                accion();
            else
                Task.Run(accion);
        }
    }

    /// <summary>
    /// Sends HTML messages through MailKit, with the host, port and credentials of the
    /// System.Net.Mail.SmtpClient handed in.
    /// </summary>
    public class EmailSender
    {
        private readonly System.Net.Mail.SmtpClient smtp;
        private readonly string remitente;

        public EmailSender(System.Net.Mail.SmtpClient smtp, string remitente)
        {
            this.smtp = smtp;
            this.remitente = remitente;
        }

        /// <summary>
        /// Errors from building, connecting or sending reach the caller, and log gains a line only
        /// for each step reached.
        /// </summary>
        public void SendEmail(string to, string subject, string body, string[] cc, string[] bcc, string[] attachments, ref string log, Hashtable embeddedImages)
        {
            var mensaje = Armar(to, subject, body, cc, bcc, attachments, embeddedImages);
            using (var cliente = new SmtpClient())
            {
                Conectar(cliente);
                log += "Conectado a " + smtp.Host + ":" + smtp.Port + "\n";
                cliente.Send(mensaje);
                log += "Mensaje enviado a " + to + "\n";
                cliente.Disconnect(true);
            }
        }

        public async Task SendEmailAsync(string to, string subject, string body, string[] cc, string[] bcc, string[] attachments, ILog log, int timeout, bool acuseDeRecibo, string direccionAcuse, Hashtable embeddedImages)
        {
            var mensaje = Armar(to, subject, body, cc, bcc, attachments, embeddedImages);
            // An empty direccionAcuse sends read receipts to remitente instead.
            if (acuseDeRecibo)
                mensaje.Headers[HeaderId.DispositionNotificationTo] = string.IsNullOrEmpty(direccionAcuse) ? remitente : direccionAcuse;
            using (var cliente = new SmtpClient { Timeout = timeout })
            {
                try
                {
                    // Conectar connects and authenticates synchronously, so it blocks the thread
                    // even in this async method.
                    Conectar(cliente);
                    await cliente.SendAsync(mensaje);
                    log?.Escribir("Mensaje enviado a " + to);
                    await cliente.DisconnectAsync(true);
                }
                catch (Exception ex)
                {
                    log?.Escribir("Error al enviar el mensaje a " + to + ": " + ex.Message);
                    throw;
                }
            }
        }

        private void Conectar(SmtpClient cliente)
        {
            cliente.Connect(smtp.Host, smtp.Port, SecureSocketOptions.Auto);
            var credencial = smtp.Credentials as NetworkCredential;
            // Login is skipped when the server offers none or the user name is empty, so a relay
            // with empty credentials is used without logging in.
            if (cliente.Capabilities.HasFlag(SmtpCapabilities.Authentication) && !string.IsNullOrEmpty(credencial?.UserName))
                cliente.Authenticate(credencial.UserName, credencial.Password);
        }

        private MimeMessage Armar(string to, string subject, string body, string[] cc, string[] bcc, string[] attachments, Hashtable embeddedImages)
        {
            var mensaje = new MimeMessage();
            mensaje.From.Add(MailboxAddress.Parse(remitente));
            // To may list several addresses separated by commas; Agregar trims each one and drops
            // blank pieces.
            Agregar(mensaje.To, to?.Split(','));
            Agregar(mensaje.Cc, cc);
            Agregar(mensaje.Bcc, bcc);
            mensaje.Subject = subject;
            var cuerpo = new BodyBuilder { HtmlBody = body };
            if (embeddedImages != null)
                foreach (DictionaryEntry imagen in embeddedImages)
                    cuerpo.LinkedResources.Add((string)imagen.Key, (byte[])imagen.Value).ContentId = (string)imagen.Key;
            if (attachments != null)
                foreach (string archivo in attachments)
                    cuerpo.Attachments.Add(Path.GetFileName(archivo), File.ReadAllBytes(archivo));
            mensaje.Body = cuerpo.ToMessageBody();
            return mensaje;
        }

        private static void Agregar(InternetAddressList lista, string[] direcciones)
        {
            if (direcciones == null) return;
            foreach (string direccion in direcciones)
                if (!string.IsNullOrWhiteSpace(direccion))
                    lista.Add(MailboxAddress.Parse(direccion.Trim()));
        }
    }
}
