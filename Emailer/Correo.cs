/*
 * Holds one outgoing message (recipient, copy lists, subject, body, attachment paths and embedded
 * images) and sends it over SMTP using the host, port, credentials and sender address from a
 * ConfiguracionCorreo. Callers set the properties and add any embedded images first, then call a
 * send method. Each send method builds a new SmtpClient and an EmailSender for that call. The
 * Enviar overloads send synchronously and return a text summary. The EnviarAsync overloads wrap
 * the send in an Action that is handed to EmailManager.send_mail.
 */
using EmailerMailKit;
using Funcion;
using MailKit;
using System;
using System.Collections;
using System.IO;
using System.Net.Mail;
using System.Threading.Tasks;

namespace Emailer
{
    public class Correo
    {
        /// <summary>
        /// Assigned anew on each synchronous Enviar call and used only to write progress lines to
        /// JsonLogsito.txt.
        /// </summary>
        Funcion.Funcion funcion;
        public string Destinatario { get; set; }
        public string[] CC { get; set; }
        public string Asunto { get; set; }
        public string Body { get; set; }
        public string[] BCC { get; set; }
        public string[] Adjuntos { get; set; }
        /// <summary>
        /// Defaults to empty and is passed to SendEmailAsync by both async overloads; the
        /// synchronous overloads never read it.
        /// </summary>
        public string AcuseDeRecibo { get; set; } = "";
        /// <summary>
        /// Maps content id to image bytes. Entries are never removed, so every image added is sent
        /// with each later send from this Correo.
        /// </summary>
        private Hashtable EmbeddedImages { get; set; }=new Hashtable();

        /// <summary>
        /// Hashtable.Add throws ArgumentException for a content id already present, so each id can
        /// be added only once per Correo. The return value is the reference for the body, e.g. cid
        /// "logo" returns "cid:logo".
        /// </summary>
        public string AddEmbeddedImage(byte[] image,string cid)
        {
            EmbeddedImages.Add(cid, image);
            return "cid:"+cid;
        }
        /// <summary>
        /// The whole file is read into memory, and a fresh GUID serves as the content id so it
        /// cannot clash with earlier entries.
        /// </summary>
        public string AddEmbeddedImage(string image_path)
        {
            return AddEmbeddedImage(File.ReadAllBytes(image_path), Guid.NewGuid().ToString());
        }
        public string AddEmbeddedImage(System.Drawing.Image image)
        {
            return AddEmbeddedImage(ImageToByteArray(image), Guid.NewGuid().ToString());    
        }
        /// <summary>
        /// Saves with the image's own RawFormat, so the bytes keep the encoding the image was
        /// loaded with.
        /// </summary>
        public byte[] ImageToByteArray(System.Drawing.Image imageIn)
        {
            using (var ms = new MemoryStream())
            {
                imageIn.Save(ms, imageIn.RawFormat);
                return ms.ToArray();
            }
        }
        /// <summary>
        /// SendEmail writes into log through ref, and this method also appends a line there for
        /// each file it cannot delete. The return value collects the success text, the send error,
        /// any deletion errors, or a notice when the configuration is null.
        /// </summary>
        public string Enviar(ConfiguracionCorreo _configuracionCorreo,ref string log, bool eliminarAdjuntos)
        {
            funcion = new Funcion.Funcion();
            funcion.escribirenarchivo("ya entro en el metodo enviar en emailer", "JsonLogsito.txt");
            string debug_mail = "";
            if (_configuracionCorreo != null)
            {
                var SMTP = new SmtpClient(_configuracionCorreo.host, _configuracionCorreo.puerto)
                {
                    Credentials = new System.Net.NetworkCredential(_configuracionCorreo.CredencialMail, _configuracionCorreo.CredencialPassword)
                };
                EmailSender emailSender = new EmailSender(SMTP, _configuracionCorreo.CorreoDeEnvio);
                // A send exception is caught and its message appended, so this method does not
                // throw when sending fails.
                try
                {
                    emailSender.SendEmail(Destinatario, Asunto, Body, CC, BCC, Adjuntos,ref log,EmbeddedImages);
                    debug_mail += "Correo Enviado Correctamente!!";
                    funcion.escribirenarchivo("en teoria ya envio en el emailer", "JsonLogsito.txt");
                }
                catch (Exception ex)
                {
                    debug_mail += Environment.NewLine + "Error al enviar el Mail: " + ex.Message;

                }
                // This loop runs after the try/catch, so when eliminarAdjuntos is set the attachment
                // files are deleted whether the send succeeded or failed.
                if (eliminarAdjuntos && Adjuntos != null)
                foreach (string _archivo in Adjuntos)
                {
                    try
                    {
                        File.Delete(_archivo);
                    }
                    catch (Exception ex)
                    {
                        // A failed delete is recorded in both log and debug_mail, and the loop
                        // moves on to the next file.
                        log += "No se pude eliminar el archivo adjunto \n";
                        debug_mail += Environment.NewLine + "Error al adjuntar los documentos al Mail: " + ex.Message;
                    }
                }

            }
            else
            {
                debug_mail += "Los atrivutos del correo fueron nulos.";
            }
            return debug_mail;
        }
        /// <summary>
        /// Follows the same flow as the ref overload, but every message in the returned text starts
        /// with a newline.
        /// </summary>
        public string Enviar(ConfiguracionCorreo _configuracionCorreo, bool eliminarAdjuntos)
        {
            funcion = new Funcion.Funcion();
            string debug_mail = "";
            funcion.escribirenarchivo("ya entro en el metodo enviar en emailer", "JsonLogsito.txt");
            if (_configuracionCorreo != null)
            {
                var SMTP = new SmtpClient(_configuracionCorreo.host, _configuracionCorreo.puerto)
                {
                    Credentials = new System.Net.NetworkCredential(_configuracionCorreo.CredencialMail, _configuracionCorreo.CredencialPassword)
                };
                EmailSender emailSender = new EmailSender(SMTP, _configuracionCorreo.CorreoDeEnvio);
                // Receives SendEmail's log text, which this overload never returns or writes
                // anywhere.
                string log_perdido = "";
                try
                {
                    funcion.escribirenarchivo("antes del sendemail en emailer", "JsonLogsito.txt");
                    emailSender.SendEmail(Destinatario, Asunto, Body, CC, BCC, Adjuntos,ref log_perdido,EmbeddedImages);
                    debug_mail += Environment.NewLine + "Correo Enviado Correctamente!!";
                    funcion.escribirenarchivo("en teoria ya se envio el correo...", "JsonLogsito.txt");
                }
                catch (Exception ex)
                {
                    debug_mail += Environment.NewLine + "Error al enviar el Mail: " + ex.Message;

                }
                // Runs after the try/catch, so files are deleted whether or not the send
                // succeeded, and one failed delete does not stop the rest.
                if (eliminarAdjuntos && Adjuntos != null)
                foreach (string _archivo in Adjuntos)
                {
                    try
                    {
                        File.Delete(_archivo);
                    }
                    catch (Exception ex)
                    {
                        debug_mail += Environment.NewLine + "Error al adjuntar en el Mail: " + ex.Message;
                    }
                }

            }
            else
            {
                debug_mail += Environment.NewLine + "Los atributos del mail fueron nulos...";
            }
            return debug_mail;
        }
        /// <summary>
        /// Does nothing when the configuration is null. This method contains no await of its own,
        /// so its Task completes once send_mail returns, and send errors never reach the caller.
        /// The timeout, the ILog, the acuse_de_recibo flag and the AcuseDeRecibo property are
        /// passed through to SendEmailAsync.
        /// </summary>
        public async Task EnviarAsync(ConfiguracionCorreo _configuracionCorreo,ILog log, int timeout, bool eliminarAdjuntos,bool acuse_de_recibo)
        {
            if(_configuracionCorreo != null)
            {
                var SMTP = new SmtpClient(_configuracionCorreo.host, _configuracionCorreo.puerto)
                {
                    Credentials = new System.Net.NetworkCredential(_configuracionCorreo.CredencialMail, _configuracionCorreo.CredencialPassword)
                };
                EmailSender email = new EmailSender(SMTP, _configuracionCorreo.CorreoDeEnvio);
                // The async lambda is stored as an Action, so it runs as async void. Send errors
                // are caught inside it, and the files, when asked for, are deleted only after the
                // awaited send finishes.
                Action _action = async () => 
                {
                    try
                    {
                        await email.SendEmailAsync(Destinatario, Asunto, Body, CC, BCC, Adjuntos, log, timeout,acuse_de_recibo,AcuseDeRecibo,EmbeddedImages);
                    }
                    catch(Exception)
                    {

                    }
                    // Delete errors are swallowed, so a locked or missing file leaves no trace.
                    if (eliminarAdjuntos && Adjuntos != null)
                    foreach (string _archivo in Adjuntos)
                    {
                        try
                        {
                            File.Delete(_archivo);
                        }
                        catch (Exception)
                        {
                        }
                    }    
                   
                };
                EmailManager.send_mail(_action, false);
            }
        }
         
        /// <summary>
        /// Same as the overload above, except the receipt flag given to SendEmailAsync is always
        /// false while AcuseDeRecibo is still passed.
        /// </summary>
        public async Task EnviarAsync(ConfiguracionCorreo _configuracionCorreo,ILog log, int timeout, bool eliminarAdjuntos)
        {
            if(_configuracionCorreo != null)
            {
                var SMTP = new SmtpClient(_configuracionCorreo.host, _configuracionCorreo.puerto)
                {
                    Credentials = new System.Net.NetworkCredential(_configuracionCorreo.CredencialMail, _configuracionCorreo.CredencialPassword)
                };
                EmailSender email = new EmailSender(SMTP, _configuracionCorreo.CorreoDeEnvio);
                Action _action = async () => 
                {
                    try
                    {
                        await email.SendEmailAsync(Destinatario, Asunto, Body, CC, BCC,Adjuntos,log,timeout,false,AcuseDeRecibo,EmbeddedImages);
                    }
                    catch(Exception)
                    {

                    }
                   
                    // Deletion follows the awaited send inside the lambda, so it happens after a
                    // success or a caught failure.
                    if (eliminarAdjuntos && Adjuntos != null)
                    foreach (string _archivo in Adjuntos)
                    {
                        try
                        {
                            File.Delete(_archivo);
                        }
                        catch (Exception)
                        {
                        }
                    }    
                   
                }
                ;
                // The false argument is passed exactly as in the other async overload.
                EmailManager.send_mail(_action, false);
            }

        }
    }
}
