// Pruebas de DescargaPro: cada una corre DescargaPro.exe con su Config.ini,
// contra el stand-in de SQL Server (SQLSTUB_PUERTO) y un servidor FTP o HTTP propio, bajo DISPLAY.
using System;
using System.IO;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DescargaPro.Tests
{
    /// <summary>
    /// Tests run one at a time (assembly attribute) because they share one SQL server, one display
    /// and fixed screen coordinates for the tray icon.
    /// </summary>
    public class PruebasDescargaPro
    {
        /// <summary>
        /// Two file entries numbered 1 and 2, each with file, table, column prefix and separator.
        /// The columns checked below are prefix plus "_" plus a header field, e.g. Ss and no_serie
        /// give Ss_no_serie.
        /// </summary>
        const string Archivos = "ARCHIVO1=Sat_Sellos.txt\r\nTABLA1=Sat_Sellos\r\nPREFIJO1=Ss\r\nSEPARADOR1=|\r\n" +
            "ARCHIVO2=Sat_Folios_CFD.txt\r\nTABLA2=Sat_Folios_CFD\r\nPREFIJO2=Sfc\r\nSEPARADOR2=|\r\n";

        static string Metodo(string Guardado, string Modificar, string Extra = "")
        {
            // Extra goes before the file list, so keys such as SOLO-PROCESAR stay in the
            // DESCARGA-PRO section that Config opened.
            return "METODO-GUARDADO=" + Guardado + "\r\nMODIFICAR=" + Modificar + "\r\n" + Extra + Archivos;
        }

        // Los valores de los archivos de prueba quedan en sus columnas, con una fila de Log_Actualizacion por tabla
        static void RevisarTablas(Corrida c)
        {
            // Ordered by serial, ss[0] is the row in state A and ss[1] the row in state R; date
            // columns are compared after Convert.ToDateTime.
            var ss = c.Filas("SELECT Ss_no_serie, Ss_fec_inicial_cert, Ss_fec_final_cert, Ss_RFC, Ss_edo_certificado FROM Sat_Sellos ORDER BY Ss_no_serie");
            Assert.Equal(2, ss.Count);
            Assert.Equal("00001000000100000001", ss[0][0]);
            Assert.Equal(new DateTime(2011, 4, 5, 17, 56, 4), Convert.ToDateTime(ss[0][1]));
            Assert.Equal(new DateTime(2016, 1, 1), Convert.ToDateTime(ss[1][2]));
            Assert.Equal("AAA010101AAA", ss[0][3]);
            Assert.Equal("A", ss[0][4]);
            Assert.Equal("R", ss[1][4]);

            var sfc = c.Filas("SELECT Sfc_RFC, Sfc_NoAprobacion, Sfc_AnoAprobacion, Sfc_Serie, Sfc_FolioInicial, Sfc_FolioFinal FROM Sat_Folios_CFD ORDER BY Sfc_RFC");
            Assert.Equal(2, sfc.Count);
            Assert.Equal("CCC030303CC3", sfc[0][0]);
            // Numeric columns go through Convert.ToDecimal, so the check holds whatever numeric
            // type the column has.
            Assert.Equal(12345m, Convert.ToDecimal(sfc[0][1]));
            Assert.Equal(2010m, Convert.ToDecimal(sfc[0][2]));
            Assert.Equal("B", sfc[1][3]);
            Assert.Equal(501m, Convert.ToDecimal(sfc[1][4]));
            Assert.Equal(1000m, Convert.ToDecimal(sfc[1][5]));

            // Ordered by name, Sat_Folios_CFD comes before Sat_Sellos; each logs 2 records, the
            // two data rows of its sample file.
            var la = c.Filas("SELECT La_Tabla, La_Total_Registros FROM Log_Actualizacion ORDER BY La_Tabla");
            Assert.Equal(2, la.Count);
            Assert.Equal("Sat_Folios_CFD", la[0][0]);
            Assert.Equal(2m, Convert.ToDecimal(la[0][1]));
            Assert.Equal("Sat_Sellos", la[1][0]);
            Assert.Equal(2m, Convert.ToDecimal(la[1][1]));
        }

        // El archivo descargado queda sin lineas en blanco ni separador final
        static void Limpio(Corrida c)
        {
            string[] l = File.ReadAllLines(Path.Combine(c.Descargas, "Sat_Sellos.txt"));
            Assert.Equal(3, l.Length);
            Assert.All(l, x => Assert.False(x.EndsWith("|") || x.Trim() == ""));
        }

        // Descarga por FTP, limpieza y carga linea por linea con su bitacora; la segunda corrida encuentra la base y omite las tablas recien cargadas
        [Fact]
        public void Ftp_Carga_Linea_Por_Linea_Y_Segunda_Corrida()
        {
            using (Corrida c = new Corrida("FTP"))
            {
                // Servir starts an anonymous FTP server holding both sample files, and its URL
                // becomes FTP-SERVER.
                c.Config(c.Servir("ftp", "Sat_Sellos.txt", Corrida.Sellos, "Sat_Folios_CFD.txt", Corrida.Folios), Metodo("LINEA", "1"));
                c.Correr();

                string log = c.Log();
                Assert.Contains("INFO: Descarga completa del archivo Sat_Sellos.txt", log);
                Assert.Contains("INFO: Descarga completa del archivo Sat_Folios_CFD.txt", log);
                Assert.Contains("INFO: Archivo Sat_Folios_CFD.txt procesado con exito.", log);
                Assert.DoesNotContain("ERROR", log);
                // Singleline match over the whole log: it starts with a line of '=' and then the
                // INICIO DEL PROCESO line, passes the Sat_Sellos success line, and ends with
                // PROCESOS FINALIZADOS, a closing '=' line and a line holding a single space. It
                // is only checked after the first run.
                Assert.Matches("(?s)^=+\r?\n[^\n]* - INICIO DEL PROCESO.* - INFO: Archivo Sat_Sellos.txt procesado con exito\\..* - PROCESOS FINALIZADOS\r?\n=+\r?\n \r?\n$", log);
                Limpio(c);
                RevisarTablas(c);

                // Same folder and database a second time; a count of still two rows in
                // Log_Actualizacion shows both tables were skipped without a new entry.
                c.Correr();
                log = c.Log();
                Assert.Contains("INFO: La tabla Sat_Sellos ya esta actualizada.", log);
                Assert.Contains("INFO: La tabla Sat_Folios_CFD ya esta actualizada.", log);
                Assert.DoesNotContain("ERROR", log);
                Assert.Equal(2, c.Filas("SELECT La_ID FROM Log_Actualizacion").Count);
            }
        }

        // Descarga por HTTP, limpieza del archivo completo (MODIFICAR=0) y carga con BULK INSERT
        [Fact]
        public void Http_Carga_Por_Bulk_Insert()
        {
            using (Corrida c = new Corrida("HTTP"))
            {
                c.Config(c.Servir("http", "Sat_Sellos.txt", Corrida.Sellos, "Sat_Folios_CFD.txt", Corrida.Folios), Metodo("ARCHIVO", "0"));
                c.Correr();

                string log = c.Log();
                Assert.Contains("INFO: Descarga completa del archivo Sat_Sellos.txt", log);
                Assert.Contains("INFO: Archivo Sat_Sellos.txt procesado con exito.", log);
                Assert.Contains("INFO: Archivo Sat_Folios_CFD.txt procesado con exito.", log);
                Assert.DoesNotContain("ERROR", log);
                Limpio(c);
                RevisarTablas(c);
            }
        }

        // SOLO-PROCESAR=SI no descarga, procesa lo que ya esta en la carpeta
        [Fact]
        public void Solo_Procesar_No_Descarga()
        {
            using (Corrida c = new Corrida("SOLO"))
            {
                // No server listens on the PuertoLibre port, so any download attempt would fail;
                // the files written below must be loaded as they are.
                c.Config("ftp://127.0.0.1:" + Corrida.PuertoLibre() + "/", Metodo("LINEA", "0", "SOLO-PROCESAR=SI\r\n"));
                Directory.CreateDirectory(c.Descargas);
                File.WriteAllText(Path.Combine(c.Descargas, "Sat_Sellos.txt"), Corrida.Sellos);
                File.WriteAllText(Path.Combine(c.Descargas, "Sat_Folios_CFD.txt"), Corrida.Folios);
                c.Correr();

                string log = c.Log();
                // Not even the word Descarga may appear, so no download was attempted.
                Assert.DoesNotContain("Descarga", log);
                Assert.DoesNotContain("ERROR", log);
                RevisarTablas(c);
            }
        }

        // Archivos sin tabla, prefijo o separador se omiten; una descarga fallida se registra y no toca la tabla
        [Fact]
        public void Errores_De_Configuracion_Y_Descarga()
        {
            using (Corrida c = new Corrida("ERR"))
            {
                string ftp = c.Servir("ftp", "Sat_Sellos.txt", Corrida.Sellos);
                // Entries 1 to 3 each omit one key (table, prefix, separator); entry 4 is
                // complete, but its file is not on the server.
                c.Config(ftp, "METODO-GUARDADO=ARCHIVO\r\nMODIFICAR=1\r\n" +
                    "ARCHIVO1=Sat_Sellos.txt\r\nPREFIJO1=Ss\r\nSEPARADOR1=|\r\n" +
                    "ARCHIVO2=Sat_Sellos.txt\r\nTABLA2=Sat_Sellos\r\nSEPARADOR2=|\r\n" +
                    "ARCHIVO3=Sat_Sellos.txt\r\nTABLA3=Sat_Sellos\r\nPREFIJO3=Ss\r\n" +
                    "ARCHIVO4=Sat_Folios_CFD.txt\r\nTABLA4=Sat_Folios_CFD\r\nPREFIJO4=Sfc\r\nSEPARADOR4=|\r\n");
                c.Correr();

                string log = c.Log();
                Assert.Contains("ERROR: Falta el nombre de la tabla del archivo Sat_Sellos.txt.", log);
                Assert.Contains("ERROR: Falta el prefijo de tabla del archivo Sat_Sellos.txt.", log);
                Assert.Contains("ERROR: Falta el separador de datos del archivo Sat_Sellos.txt.", log);
                // 550 is the FTP reply for a file that is not available, here the missing
                // Sat_Folios_CFD.txt.
                Assert.Matches("ERROR: .*550", log);
                Assert.Contains("ERROR: El archivo Sat_Folios_CFD.txt no se descargo correctamente.", log);
                Assert.Contains("PROCESOS FINALIZADOS", log);
                // Sat_Sellos.txt is downloaded, but all three of its entries are skipped, so
                // neither table gets rows.
                Assert.Empty(c.Filas("SELECT La_ID FROM Log_Actualizacion"));
                Assert.Empty(c.Filas("SELECT Ss_RFC FROM Sat_Sellos"));
            }
        }

        // Sin servidor ni contraseña pide la configuracion; cancelada termina, aceptada la guarda y sigue
        [Fact]
        public void Dialogo_De_Primera_Configuracion()
        {
            using (Corrida c = new Corrida("CONFIG"))
            {
                // Conexion false leaves out SERVER and PASSWORD; the FTP address has no port and
                // no server answers there.
                c.Config(null, "SOLO-PROCESAR=SI\r\nFTP-SERVER=ftp://127.0.0.1/\r\nCARPETA-DESCARGA=" + c.Descargas + "\r\n" + Archivos, false);
                var p = c.Iniciar();
                // Waits for a visible window whose title starts with "Configuraci", focuses it
                // with --sync so the keys land there, and Escape cancels.
                Corrida.Xdo("windowactivate", "--sync", Corrida.Ventana("^Configuraci"));
                Corrida.Xdo("key", "Escape");
                c.Terminar(p);
                Assert.DoesNotContain("PROCESOS FINALIZADOS", c.Log());
                Assert.Null(new Ini(Path.Combine(c.Dir, "Config.ini")).Leer("CONEXION", "SERVER"));

                p = c.Iniciar();
                Corrida.Xdo("windowactivate", "--sync", Corrida.Ventana("^Configuraci"));
                // Server in the focused field, two Tabs to the password field, then Return
                // accepts.
                Corrida.Xdo("type", "--delay", "30", c.Servidor);
                Corrida.Xdo("key", "Tab", "Tab");
                Corrida.Xdo("type", "--delay", "30", "Prueba.2024");
                Corrida.Xdo("key", "Return");
                c.Terminar(p);

                Ini ini = new Ini(Path.Combine(c.Dir, "Config.ini"));
                Assert.Equal(c.Servidor, ini.Leer("CONEXION", "SERVER"));
                // The saved password must equal the one in the program's shipped ini.
                Assert.Equal(new Ini(Path.Combine(Corrida.Programa, "Config.ini")).Leer("CONEXION", "PASSWORD"), ini.Leer("CONEXION", "PASSWORD"));
                // Nothing serves FTP at that address, so the download error is expected and
                // nothing is loaded.
                Assert.Contains("ERROR: El archivo Sat_Sellos.txt no se descargo correctamente.", c.Log());
                Assert.Contains("PROCESOS FINALIZADOS", c.Log());
                Assert.Empty(c.Filas("SELECT La_ID FROM Log_Actualizacion"));
            }
        }

        // Sin servidor FTP ni carpeta de descarga pide la configuracion y la corrida sigue con lo capturado
        [Fact]
        public void Dialogo_Sin_Servidor_FTP()
        {
            using (Corrida c = new Corrida("SINFTP"))
            {
                string ftp = c.Servir("ftp", "Sat_Sellos.txt", Corrida.Sellos, "Sat_Folios_CFD.txt", Corrida.Folios);
                c.Config(null, Metodo("LINEA", "1"));
                var p = c.Iniciar();
                Corrida.Xdo("windowactivate", "--sync", Corrida.Ventana("^Configuraci"));
                // Four Tabs move from the first field to the FTP server field; one more reaches
                // the download folder.
                Corrida.Xdo("key", "Tab", "Tab", "Tab", "Tab");
                Corrida.Xdo("type", "--delay", "30", ftp);
                Corrida.Xdo("key", "Tab");
                Corrida.Xdo("type", "--delay", "30", c.Descargas);
                Corrida.Xdo("key", "Return");
                c.Terminar(p);

                Assert.Equal(ftp, new Ini(Path.Combine(c.Dir, "Config.ini")).Leer("DESCARGA-PRO", "FTP-SERVER"));
                Assert.Contains("INFO: Descarga completa del archivo Sat_Folios_CFD.txt", c.Log());
                RevisarTablas(c);
            }
        }

        /// <summary>
        /// Matches titles starting with "DescargaPRO (", with the parenthesis escaped for the
        /// regex.
        /// </summary>
        const string Principal = "^DescargaPRO \\(";

        static void Oculta()
        {
            // Hidden means a window with this title exists but none is visible; polls for up to 60
            // s.
            Corrida.Esperar(() => Corrida.Xdo("search", "--name", Principal) != "" && Corrida.Xdo("search", "--onlyvisible", "--name", Principal) == "", 60, "la ventana oculta");
        }

        // Con Mono la primera orden puede dejar la ventana oculta (la muestra minimizada y el Resize la esconde)
        static void Mostrar(Action Orden)
        {
            // Up to three attempts, each waiting 10 s for the visible window; the final 1 s call
            // throws the timeout exception if it is still hidden.
            for (int i = 0; i < 3; i++)
            {
                Orden();
                try { Corrida.Ventana(Principal, 10); return; } catch (Exception) { }
            }
            Corrida.Ventana(Principal, 1);
        }

        // Abre el menu del icono de la bandeja y elige la opcion a la altura dada
        static void Menu(string Y)
        {
            // trayer is docked top-left with a height of 24, so 12,12 is taken as the icon; button
            // 3 opens its menu.
            Corrida.Xdo("mousemove", "12", "12", "click", "3");
            // The menu is recognised as a visible window with an empty title positioned at 12,12;
            // %@ runs getwindowgeometry on every search result.
            Corrida.Esperar(() => Corrida.Xdo("search", "--onlyvisible", "--name", "^$", "getwindowgeometry", "%@").Contains("Position: 12,12"), 30, "el menu de la bandeja");
            // The item is chosen only by height: the test uses 24 for restore and 46 for exit.
            Corrida.Xdo("mousemove", "60", Y, "click", "1");
        }

        // En la bandeja, doble clic y Restaurar muestran la ventana; Salir la cierra y cancela la descarga en curso
        [Fact]
        public void Bandeja_Restaurar_Y_Salir()
        {
            using (Corrida c = new Corrida("BANDEJA"))
            {
                // An inline Python server announces 10000000 bytes but writes 1 KiB every 0.1 s,
                // 3000 times, about 3 MB over 300 s, so the download is still running when Salir
                // is chosen.
                string http = "http://127.0.0.1:" + c.Python("-c \"import http.server,time\n" +
                    "class H(http.server.BaseHTTPRequestHandler):\n" +
                    " def do_GET(s):\n  s.send_response(200); s.send_header('Content-Length','10000000'); s.end_headers()\n" +
                    "  for i in range(3000): s.wfile.write(b'x'*1024); s.wfile.flush(); time.sleep(0.1)\n" +
                    "http.server.HTTPServer(('127.0.0.1',{0}),H).serve_forever()\"") + "/";
                c.Config(http, Metodo("LINEA", "1"));
                // El area de notificacion (trayer) va en la esquina superior izquierda
                var trayer = System.Diagnostics.Process.Start("trayer", "--edge top --align left --widthtype request --height 24 --SetDockType true");
                try
                {
                    Corrida.Esperar(() => Corrida.Xdo("search", "--name", "^panel$") != "", 30, "el area de notificacion");
                    var p = c.Iniciar();
                    // A file in Descargas shows that the download has started; the window is then
                    // expected to be hidden.
                    Corrida.Esperar(() => Directory.Exists(c.Descargas) && Directory.GetFiles(c.Descargas).Length > 0, 90, "la descarga");
                    Oculta();

                    // Double click with left button on the icon.
                    Mostrar(() => Corrida.Xdo("mousemove", "12", "12", "click", "--repeat", "2", "--delay", "100", "1"));
                    // Minimizing must hide the window again before the menu is tried.
                    Corrida.Xdo("windowminimize", "--sync", Corrida.Ventana(Principal));
                    Oculta();

                    Mostrar(() => Menu("24"));

                    Menu("46");
                    // Waiting for the final log line first keeps Terminar's 60 s limit from
                    // covering the shutdown.
                    Corrida.Esperar(() => c.Log().Contains("PROCESOS FINALIZADOS"), 60, "el fin del proceso");
                    c.Terminar(p, 60);
                }
                finally
                {
                    // Killed in finally, so a failed step does not leave the panel running for the
                    // next test.
                    trayer.Kill();
                }

                string log = c.Log();
                // No "Descarga completa" shows the slow download was cancelled rather than
                // finished.
                Assert.DoesNotContain("Descarga completa", log);
                Assert.Contains("PROCESOS FINALIZADOS", log);
            }
        }
    }
}
