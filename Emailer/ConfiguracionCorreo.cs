namespace Emailer
{
    /// <summary>
    /// The SMTP settings of one sender, as CONFIGURACION_EMAIL holds them.
    /// </summary>
    public class ConfiguracionCorreo
    {
        public string host { get; set; }
        public int puerto { get; set; }
        public string CredencialMail { get; set; }
        public string CredencialPassword { get; set; }
        public string CorreoDeEnvio { get; set; }
        public string BCC { get; set; }
        public string CC { get; set; }
    }
}
