// Ayudante de las pruebas: prepara una carpeta con DescargaPro.exe y su Config.ini, arranca los
// servidores FTP/HTTP que la corrida usa, corre el programa como un usuario y lee la bitacora y la base.
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace DescargaPro.Tests
{
    public class Corrida : IDisposable
    {
        /// <summary>
        /// Resolved from the test output folder by climbing five levels to the program's Release
        /// build; every file found there is copied into each run folder, so the program's own
        /// Config.ini arrives too and is later overwritten by Config.
        /// </summary>
        public static readonly string Programa = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../DescargaPro/bin/Release/net48"));
        /// <summary>
        /// Sample data: a header, one row ending with the separator, an empty line, a row without
        /// the trailing separator and a whitespace-only line; ReadAllLines sees five lines, and
        /// after cleaning three remain (header plus two rows), which Limpio checks.
        /// </summary>
        public const string Sellos = "no_serie|fec_inicial_cert|fec_final_cert|RFC|edo_certificado|\r\n00001000000100000001|2011-04-05 17:56:04|2015-04-05 17:56:04|AAA010101AAA|A|\r\n\r\n00001000000100000002|2012-01-01 00:00:00|2016-01-01 00:00:00|BBB020202BB2|R\r\n  \r\n";
        /// <summary>
        /// Same shape for the second table but with "\n" endings, an empty line right after the
        /// header and a last row without the trailing separator.
        /// </summary>
        public const string Folios = "RFC|NoAprobacion|AnoAprobacion|Serie|FolioInicial|FolioFinal|\n\nCCC030303CC3|12345|2010|A|1|500|\nDDD040404DD4|67890|2011|B|501|1000\n";

        public readonly string Dir;
        public readonly string Base;
        public readonly string Descargas;
        public readonly string Servidor;
        private readonly List<Process> Procesos = new List<Process>();
        public readonly System.Text.StringBuilder Salida = new System.Text.StringBuilder();

        public Corrida(string Nombre)
        {
            // An eight-hex-digit slice of a new GUID keeps folders apart when the same Nombre runs
            // more than once.
            Dir = Path.Combine(Path.GetTempPath(), "descargapro-" + Nombre + "-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            // Ticks modulo 100000000 keeps the name short while still differing between runs;
            // "FTP" gives PRUEBA_FTP_ followed by up to eight digits.
            Base = "PRUEBA_" + Nombre + "_" + DateTime.Now.Ticks % 100000000;
            Descargas = Path.Combine(Dir, "Descargas");
            // The port comes from SQLSTUB_PUERTO; if the variable is unset, the string ends in a
            // bare comma.
            Servidor = "127.0.0.1," + Environment.GetEnvironmentVariable("SQLSTUB_PUERTO");
            Directory.CreateDirectory(Dir);
            // The folder is new, so File.Copy needs no overwrite flag.
            foreach (string f in Directory.GetFiles(Programa)) { File.Copy(f, Path.Combine(Dir, Path.GetFileName(f))); }
        }

        // Config.ini con la conexion al stand-in; "extra" agrega o reemplaza claves de DESCARGA-PRO
        public void Config(string Ftp, string Extra, bool Conexion = true)
        {
            // The password is read from the ini next to the built program, so the written file
            // carries that same value.
            string sPassword = new Ini(Path.Combine(Programa, "Config.ini")).Leer("CONEXION", "PASSWORD");
            // With Conexion false, SERVER and PASSWORD are left out, which makes the dialog tests
            // reach the configuration window; a null Ftp likewise leaves out FTP-SERVER and
            // CARPETA-DESCARGA. Extra is appended last, inside DESCARGA-PRO.
            string s = "[CONEXION]\r\n" + (Conexion ? "SERVER=" + Servidor + "\r\nPASSWORD=" + sPassword + "\r\n" : "") + "USER-ID=sa\r\n\r\n[DESCARGA-PRO]\r\n" +
                "DATABASE=" + Base + "\r\n" + (Ftp == null ? "" : "FTP-SERVER=" + Ftp + "\r\nCARPETA-DESCARGA=" + Descargas + "\r\n") + Extra;
            File.WriteAllText(Path.Combine(Dir, "Config.ini"), s);
        }

        public static int PuertoLibre()
        {
            // Port 0 lets the operating system pick a free port; the listener is stopped before
            // returning so the caller's server can bind it.
            TcpListener l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int p = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return p;
        }

        // Arranca python3 con los argumentos (el puerto va en {0}) y espera a que el puerto conteste
        public int Python(string Argumentos)
        {
            int p = PuertoLibre();
            // The port is inserted with string.Format, so any other braces in Argumentos must be
            // doubled.
            Procesos.Add(Process.Start(new ProcessStartInfo("/usr/bin/python3", string.Format(Argumentos, p)) { UseShellExecute = false, RedirectStandardError = true }));
            // Polls every 200 ms for up to 30 s; any connect exception counts as not ready yet.
            Esperar(() => { try { using (new TcpClient("127.0.0.1", p)) { return true; } } catch { return false; } }, 30, "servidor en el puerto " + p);
            return p;
        }

        // Servidor FTP anonimo o HTTP sobre una carpeta con los archivos dados (nombre, contenido)
        public string Servir(string Tipo, params string[] Archivos)
        {
            string d = Path.Combine(Dir, "servidor");
            Directory.CreateDirectory(d);
            // Archivos alternates name and content, so index i is a file name and i + 1 its text;
            // an odd count throws when the last name has no content.
            for (int i = 0; i < Archivos.Length; i += 2) { File.WriteAllText(Path.Combine(d, Archivos[i]), Archivos[i + 1]); }
            // Both branches serve the same "servidor" folder, so a second Servir call in one run
            // adds to the same files.
            if (Tipo == "ftp") { return "ftp://127.0.0.1:" + Python("-m pyftpdlib -i 127.0.0.1 -p {0} -d " + d) + "/"; }
            return "http://127.0.0.1:" + Python("-m http.server {0} --bind 127.0.0.1 -d " + d) + "/";
        }

        public Process Iniciar()
        {
            ProcessStartInfo psi = new ProcessStartInfo("mono", "DescargaPro.exe") { WorkingDirectory = Dir, UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
            psi.EnvironmentVariables["MONO_IOMAP"] = "all";
            Process p = Process.Start(psi);
            // The output and error events can arrive on different threads, so both lock Salida
            // before appending.
            p.OutputDataReceived += (s, e) => { lock (Salida) { Salida.AppendLine(e.Data); } };
            p.ErrorDataReceived += (s, e) => { lock (Salida) { Salida.AppendLine(e.Data); } };
            p.BeginOutputReadLine();
            p.BeginErrorReadLine();
            Procesos.Add(p);
            return p;
        }

        public void Terminar(Process p, int Segundos = 240)
        {
            // The first wait bounds the run and reports the log and output on timeout. The
            // parameterless WaitForExit that follows also waits for the asynchronous output
            // handlers, so Salida is complete before the exit code is checked.
            Assert(p.WaitForExit(Segundos * 1000), "DescargaPro no termino en " + Segundos + " s. Bitacora:\n" + Log() + "\nSalida:\n" + Salida);
            p.WaitForExit();
            Assert(p.ExitCode == 0, "DescargaPro salio con el codigo " + p.ExitCode + ". Salida:\n" + Salida);
        }

        public void Correr() { Terminar(Iniciar()); }

        public string Log()
        {
            string d = Path.Combine(Dir, "LOGS");
            string s = "";
            // Concatenates every file in LOGS; a missing folder yields an empty string, which a
            // test can read before the program has written anything.
            if (Directory.Exists(d)) { foreach (string f in Directory.GetFiles(d)) { s += File.ReadAllText(f); } }
            return s;
        }

        public List<object[]> Filas(string Sql)
        {
            List<object[]> l = new List<object[]>();
            using (SqlConnection c = new SqlConnection("Server=" + Servidor + ";User ID=sa;Password=Prueba.2024;Initial Catalog=" + Base))
            {
                c.Open();
                using (SqlDataReader r = new SqlCommand(Sql, c).ExecuteReader())
                {
                    // GetValues copies each row into its own array, so the values stay usable
                    // after the reader and connection close.
                    while (r.Read()) { object[] v = new object[r.FieldCount]; r.GetValues(v); l.Add(v); }
                }
            }
            return l;
        }

        // Espera una ventana visible por su titulo (expresion regular de xdotool)
        public static string Ventana(string Titulo, int Segundos = 90)
        {
            string w = "";
            // Keeps only the first line of xdotool's output, the first matching window id; an
            // empty string means no match yet.
            Esperar(() => (w = Xdo("search", "--onlyvisible", "--name", Titulo).Split('\n')[0]) != "", Segundos, "la ventana " + Titulo);
            return w;
        }

        public static string Xdo(params string[] Args)
        {
            // Each argument is wrapped in double quotes so values with spaces or regex characters
            // reach xdotool as one argument.
            Process p = Process.Start(new ProcessStartInfo("xdotool", string.Join(" ", Array.ConvertAll(Args, a => "\"" + a + "\""))) { UseShellExecute = false, RedirectStandardOutput = true });
            // Reading stdout to the end before WaitForExit keeps the child from blocking on a full
            // pipe.
            string s = p.StandardOutput.ReadToEnd();
            p.WaitForExit();
            return s.Trim();
        }

        public static void Esperar(Func<bool> Condicion, int Segundos, string Que)
        {
            DateTime fin = DateTime.Now.AddSeconds(Segundos);
            // The condition is checked before the deadline, so one that is already true returns at
            // once even with zero seconds. On timeout, the exception names what was awaited.
            while (!Condicion())
            {
                Assert(DateTime.Now < fin, "No aparecio " + Que + " en " + Segundos + " s.");
                Thread.Sleep(200);
            }
        }

        private static void Assert(bool b, string Msg) { if (!b) { throw new Exception(Msg); } }

        public void Dispose()
        {
            // Errors are swallowed so every process is tried and the folder delete still runs; the
            // delete also ignores failures such as files still in use.
            foreach (Process p in Procesos) { try { if (!p.HasExited) { p.Kill(); p.WaitForExit(5000); } } catch { } }
            try { Directory.Delete(Dir, true); } catch { }
        }
    }

    // Lectura simple de Config.ini para las pruebas
    public class Ini
    {
        private readonly string[] Lineas;
        public Ini(string Path) { Lineas = File.ReadAllLines(Path); }

        /// <summary>
        /// Section headers are lines starting with "[" and are trimmed of brackets and spaces. A
        /// key matches only at the start of a line in the current section, the first match wins,
        /// and its value is returned untrimmed. Null means the key is absent, which the dialog test
        /// checks for SERVER.
        /// </summary>
        public string Leer(string Seccion, string Clave)
        {
            string s = "";
            foreach (string l in Lineas)
            {
                if (l.StartsWith("[")) { s = l.Trim('[', ']', ' '); }
                else if (s == Seccion && l.StartsWith(Clave + "=")) { return l.Substring(Clave.Length + 1); }
            }
            return null;
        }
    }
}
