// Ejemplo: un correo con una imagen incrustada, por el servidor SMTP local (127.0.0.1:8025).
//   mono bin/EjemploCorreo.exe destinatario@correo.com.py logo.png
using Emailer;
using System;

class Ejemplo
{
    static void Main(string[] argumentos)
    {
        var correo = new Correo { Destinatario = argumentos[0], Asunto = "Ejemplo", Adjuntos = new string[0] };
        correo.Body = "<p>Saludos</p><img src='" + correo.AddEmbeddedImage(argumentos[1]) + "'/>";
        var configuracion = new ConfiguracionCorreo { host = "127.0.0.1", puerto = 8025, CredencialMail = "", CredencialPassword = "", CorreoDeEnvio = "ventas@empresa.com.py" };
        string log = "";
        Console.WriteLine(correo.Enviar(configuracion, ref log, false));
    }
}
