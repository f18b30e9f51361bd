/*
 * Starts the downloader by loading settings from Config.ini in the startup folder into the shared
 * Clases.Global fields, building the list of files to process from numbered keys, and assembling a
 * database connection string. When server, user or password is missing, or when the connection
 * cannot start, frmConfig is shown. Global.OK is cleared before that form opens and checked after
 * it closes, and it decides whether to carry on. The main form runs only when a connection starts
 * and there are files, a download server and a download folder.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace DescargaPro
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            // The collection must exist before the numbered-file loop below adds to it.
            Clases.Global.Coleccion = new List<Clases.Global.Archivos>();
            Clases.Global.INI_PATH = Application.StartupPath + "/Config.ini";
            Clases.Global.APP_PATH = Application.StartupPath;

            Clases.Ini INI = new Clases.Ini(Clases.Global.INI_PATH);
            Clases.Crypto CRY = new Clases.Crypto("CRYPTO_KEY_PLACEHOLDER");

            Clases.Global.Genera_Log("INICIO DEL PROCESO", 1);

            Clases.Global.CON_SERVER = INI.Leer_Ini("CONEXION", "SERVERDB", "");

            // SERVERDB takes priority; the older SERVER key is read only when SERVERDB is absent
            // or empty.
            if (Clases.Global.CON_SERVER == "")
            {
                Clases.Global.CON_SERVER = INI.Leer_Ini("CONEXION", "SERVER", "");
            }

            Clases.Global.CON_USER_ID = INI.Leer_Ini("CONEXION", "USER-ID", "sa");

            string sEncrypt = INI.Leer_Ini("CONEXION", "PASSWORD", "");
            // The PASSWORD value from the INI is passed through Crypto.Encrypt, and that result is
            // what goes into the connection string.
            Clases.Global.CON_PASSWORD = CRY.Encrypt(sEncrypt);

            Clases.Global.CON_TIME_OUT = INI.Leer_Ini("CONEXION", "TIME-OUT", "30");

            Clases.Global.CON_DATABASE = INI.Leer_Ini("DESCARGA-PRO", "DATABASE", "MPROARCHIVOS");
            Clases.Global.FTP_SERVER = INI.Leer_Ini("DESCARGA-PRO", "FTP-SERVER", "");
            Clases.Global.CARPETA_DESCARGA = INI.Leer_Ini("DESCARGA-PRO", "CARPETA-DESCARGA", "");
            Clases.Global.SOLO_PROCESAR = INI.Leer_Ini("DESCARGA-PRO", "SOLO-PROCESAR", "");
            Clases.Global.METODO_GUARDADO = INI.Leer_Ini("DESCARGA-PRO", "METODO-GUARDADO", "");
            Clases.Global.MODIFICAR = INI.Leer_Ini("DESCARGA-PRO", "MODIFICAR", "1");
            Clases.Global.METODO = "";

            if (Clases.Global.FTP_SERVER.ToUpper().IndexOf("FTP") < 0)
            {
                Clases.Global.METODO = "HTML";
            }
            else
            {
                Clases.Global.METODO = "FTP";
            }

            bool bFinal = false;
            int y = 0;

            Clases.Global.Coleccion.Clear();

            // Reads ARCHIVO1, ARCHIVO2 and so on, stopping at the first missing or empty key, so a
            // gap such as no ARCHIVO3 hides ARCHIVO4 and later entries.
            while (!bFinal)
            {
                y += 1;
                Clases.Global.Archivos Arc = new Clases.Global.Archivos();
                Arc.Archivo = INI.Leer_Ini("DESCARGA-PRO", "ARCHIVO" + y.ToString(), "");

                if (Arc.Archivo != "")
                {
                    // The counter is zero-padded to four digits, so entry 12 gets ID "0012".
                    Arc.ID = y.ToString("0000");
                    Arc.Tabla = INI.Leer_Ini("DESCARGA-PRO", "TABLA" + y.ToString(), "");
                    Arc.Prefijo = INI.Leer_Ini("DESCARGA-PRO", "PREFIJO" + y.ToString(), "");
                    Arc.Separador = INI.Leer_Ini("DESCARGA-PRO", "SEPARADOR" + y.ToString(), "");
                    Clases.Global.Coleccion.Add(Arc);
                }
                else
                {
                    bFinal = true;
                }
            }

            Clases.Global.Conexion = new Clases.Conexion();

            bool bEjecutar = true;

            // A missing credential opens the settings form, and a cancelled or unconfirmed dialog
            // leaves OK false, which skips everything below.
            if ((Clases.Global.CON_SERVER == "") || (Clases.Global.CON_PASSWORD == "") || (Clases.Global.CON_USER_ID == ""))
            {
                Clases.Global.OK = false;
                frmConfig Con = new frmConfig();
                Con.Cargar();
                Con.ShowDialog();

                if (!Clases.Global.OK) { bEjecutar = false; }
            }

            if (bEjecutar)
            {
                // The placeholders are replaced by plain text substitution, so values are inserted
                // exactly as stored.
                string sConec = "Persist Security Info=False;User ID={USER};Password={PASS};Server={SERVER}";
                sConec = sConec.Replace("{SERVER}", Clases.Global.CON_SERVER);
                sConec = sConec.Replace("{USER}", Clases.Global.CON_USER_ID);
                sConec = sConec.Replace("{PASS}", Clases.Global.CON_PASSWORD);

                Clases.Global.STRING_CON = sConec;

                if (!Clases.Global.Validar_Base())
                {
                    Clases.Global.Genera_Log("ERROR: " + Clases.Global.sError, 0);
                }
                else
                {
                    // Initial Catalog is added only after Validar_Base succeeds, so that check
                    // runs against the server without a catalog.
                    Clases.Global.STRING_CON = Clases.Global.STRING_CON + ";Initial Catalog=" + Clases.Global.CON_DATABASE;
                    int n = 0;
                    bool bIniciar = false;

                    // There are at most three attempts, and another pass happens only if the
                    // settings form sets Global.OK to true.
                    do
                    {
                        bool bContinue = true;

                        if (!Clases.Global.Conexion.Iniciar())
                        {
                            bContinue = false;
                        }

                        // A successful connection alone is not enough, because at least one file,
                        // a download server and a download folder must also be configured.
                        if (bContinue && Clases.Global.Coleccion.Count != 0 && Clases.Global.FTP_SERVER != "" && Clases.Global.CARPETA_DESCARGA != "")
                        {
                            bIniciar = true;
                            break;
                        }
                        else
                        {
                            n = n + 1;

                            // On the third failure the connection error, if any, is logged and the
                            // loop ends without showing the form again.
                            if (n == 3)
                            {
                                if (Clases.Global.Conexion.sError != "")
                                {
                                    Clases.Global.Genera_Log("ERROR: " + Clases.Global.Conexion.sError, 0);
                                }

                                break;
                            }

                            Clases.Global.OK = false;
                            frmConfig Config = new frmConfig();
                            Config.Cargar();
                            Config.ShowDialog();
                        }
                    }
                    while (Clases.Global.OK);

                    if (bIniciar)
                    {
                        // Application.Run blocks until the main form closes, so the final log
                        // entry records the end of processing.
                        Application.Run(new frmPrincipal());
                        Clases.Global.Genera_Log("PROCESOS FINALIZADOS", 2);
                    }
                }
            }

            Application.Exit();
        }
    }
}
