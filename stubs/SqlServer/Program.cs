// Stand-in de SQL Server: reemplazo sencillo de SQL Server para las pruebas y corridas de este proyecto.
// Este archivo lee la configuración (puerto, carpeta de datos, usuario y contraseña) y atiende
// cada conexión TDS de 127.0.0.1 en su propio hilo.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text.Json;
using System.Threading;

namespace SqlServer
{
    public class Configuracion
    {
        public int Puerto { get; set; } = 1433;
        public string Datos { get; set; } = "/tmp/sqlserver-datos";
        public string Usuario { get; set; } = "sa";
        public string Password { get; set; } = "Prueba.2024";
    }

    public static class Program
    {
        public static Configuracion Config;

        public static int Main(string[] args)
        {
            string archivo = args.Length > 0 ? args[0] : Path.Combine(AppContext.BaseDirectory, "sqlserver.json");
            Config = File.Exists(archivo)
                ? JsonSerializer.Deserialize<Configuracion>(File.ReadAllText(archivo), new JsonSerializerOptions { PropertyNameCaseInsensitive = true })
                : new Configuracion();
            string puerto = Environment.GetEnvironmentVariable("SQLSTUB_PUERTO");
            string datos = Environment.GetEnvironmentVariable("SQLSTUB_DATOS");
            if (!string.IsNullOrEmpty(puerto)) Config.Puerto = int.Parse(puerto);
            if (!string.IsNullOrEmpty(datos)) Config.Datos = datos;

            Directory.CreateDirectory(Config.Datos);
            if (Motor.Archivo("master") == null) Motor.CrearBase("master");

            var escucha = new TcpListener(IPAddress.Loopback, Config.Puerto);
            escucha.Start();
            Console.WriteLine("SqlServer stand-in escuchando en 127.0.0.1:" + Config.Puerto);
            while (true)
            {
                TcpClient cliente = escucha.AcceptTcpClient();
                new Thread(() => new Sesion(cliente).Atender()) { IsBackground = true }.Start();
            }
        }
    }
}
