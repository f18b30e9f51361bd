/*
 * Downloads each file listed in Global.Coleccion from Global.FTP_SERVER into
 * Global.CARPETA_DESCARGA, over FTP or a generic web request depending on Global.METODO. It then
 * cleans each file and loads it into its SQL Server table, either with BULK INSERT or one row at a
 * time, and records each load in Log_Actualizacion. IniciaProcesos runs on the first Shown event
 * and does the two passes in order. Each download or load runs on a worker thread while the UI
 * thread polls the shared Procesando flag, shows Parcial and Total, and pumps messages. Workers
 * report failure through Global.sError, which the UI loop logs and clears after every file.
 */
using DescargaPro.Clases;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using System.Windows.Forms;

namespace DescargaPro
{
    public partial class frmPrincipal : Form
    {
        /// <summary>
        /// Set by the UI thread before a worker starts and cleared by the worker on each of its
        /// exit paths. The polling loops in IniciaProcesos, the timer animation and FormClosing all
        /// read it.
        /// </summary>
        private bool Procesando = false;
        /// <summary>
        /// Makes IniciaProcesos run only on the first Shown event, not again each time the form is
        /// shown from the tray.
        /// </summary>
        private bool PrimeraVez = true;
        /// <summary>
        /// Number of the next animation frame in ListaP. Tiempo_Tick keeps it in the range 1 to 8,
        /// so the key Img0.bmp is never reached by the cycle.
        /// </summary>
        private int iGiros = 1;
        /// <summary>
        /// File being downloaded or processed. The UI thread writes it before starting a worker,
        /// and the worker reads it to build paths and messages.
        /// </summary>
        private string NombreArchivo;
        /// <summary>
        /// Position in Global.Coleccion of the file being loaded. ProcesaArchivo reads it to get
        /// the table, separator and prefix.
        /// </summary>
        private int Indice;
        /// <summary>
        /// Progress denominator: kilobytes of the file during a download, and the line count
        /// produced by Modificar_Linea during processing.
        /// </summary>
        private double Total;
        /// <summary>
        /// Progress numerator: kilobytes received during a download, or the current row number in
        /// Line_Insert_x_Line.
        /// </summary>
        private double Parcial;

        public frmPrincipal()
        {
            InitializeComponent();
            // Mono no agrega el NotifyIcon al contenedor que recibe: sin esto no se desecha con la forma
            components.Add(niBandeja);
        }

        //Metodo para obtener el peso del archivo
        private long GetSizeFileFTP(string sPath)
        {
            // Asks the server for the file size with an anonymous login. On any failure the
            // message goes to Global.sError and 0 is returned, so the download still goes ahead
            // with a Total of 0.
            try
            {
                FtpWebRequest Ftp = (System.Net.FtpWebRequest)WebRequest.Create(sPath);
                Ftp.Credentials = new NetworkCredential("anonymous", "anonymous");
                Ftp.KeepAlive = false;
                Ftp.Method = WebRequestMethods.Ftp.GetFileSize;//Obtenemos el tamaño
                Ftp.UseBinary = true;

                // For a GetFileSize request, ContentLength carries the size the server reports.
                // The response is closed before returning, and KeepAlive is false, so the
                // connection is not kept.
                FtpWebResponse Rsp = (FtpWebResponse)Ftp.GetResponse();
                long Tam = Rsp.ContentLength;
                Rsp.Close();
                return Tam;
            }
            catch (Exception Ex)
            {
                Global.sError = Ex.Message;
                return 0;
            }
        }

        // ******************* Metodo para descargar archivos *******************
        private void DownloadFTPSincronico()
        {
            // Runs on the worker thread started by IniciaProcesos. Both the success path and the
            // catch end by clearing Procesando, which is what releases the UI polling loop.
            try
            {
                // Directorio donde se guardaratn los archivo descargados
                string FolderPathDestiny = Global.CARPETA_DESCARGA;
                // Creates the download folder if it is missing, so a first run on a new machine
                // can write files.
                if (!Directory.Exists(FolderPathDestiny))
                {
                    Directory.CreateDirectory(FolderPathDestiny);
                }
                //Paths
                string PathDestiny = Global.CARPETA_DESCARGA + "\\" + NombreArchivo;
                string FileToDowload = Global.FTP_SERVER + NombreArchivo;
 
                // Only the exact string "FTP" selects FtpWebRequest. Any other value goes through
                // WebRequest.Create, where the URI scheme picks the protocol.
                if (Global.METODO == "FTP")
                {
                    // Construimos el request
                    FtpWebRequest request = (FtpWebRequest)WebRequest.Create(FileToDowload);
                    request.Credentials = new NetworkCredential("anonymous", "anonymous");
                    request.KeepAlive = false;
                    request.Method = WebRequestMethods.Ftp.DownloadFile;//Establecemos el modo de transferencia como descarga
                    request.UseBinary = true;
                    request.Proxy = null;
                    request.EnableSsl = false;

                    int buffLength = 2048; //Tamaño del buffer, 2KB por ciclos
                    // The size is fetched by a separate request because the download stream itself
                    // gives no total. It is 0 if that request failed.
                    long fileSize = GetSizeFileFTP(FileToDowload);// Obtenemos el tamaño del archivo
                    double currentDownload = 0.0;

                    // fileSize / 1024 is integer division on long before it is widened to double,
                    // so 5000 bytes shows as 4 KB.
                    Total = fileSize / 1024;
                    Parcial = 0;

                    request.Method = WebRequestMethods.Ftp.DownloadFile;

                    // Despues de todo el proceso anterior obtenemos la traias del archivo
                    byte[] buffer = new byte[buffLength];
                    // Luego abrimos el stream br donde guardaremos el archivo descargado
                    if (File.Exists(PathDestiny))
                    {
                        File.Delete(PathDestiny);
                    }
                    // Creates the file empty and closes it so the FileStream below can use
                    // FileMode.Open. The delete above matters because Open does not truncate
                    // existing content.
                    StreamWriter NuevoArchivo = new StreamWriter(PathDestiny, false, System.Text.Encoding.Default);
                    NuevoArchivo.Close();
                    
                    // FileShare.None stops other processes from opening the file while it is being
                    // written.
                    using (FileStream fs = new FileStream(PathDestiny, FileMode.Open, FileAccess.Write, FileShare.None))
                    {
                        using (Stream sr = request.GetResponse().GetResponseStream())
                        {
                            // Read returns 0 only at the end of the stream, which ends the loop. A
                            // shorter read in mid-stream just writes fewer bytes.
                            int bytes = sr.Read(buffer, 0, buffLength);
                            // Leemos y procedemos a guardar el archivo localmente
                            while (bytes != 0)
                            {
                                fs.Write(buffer, 0, bytes);
                                currentDownload += bytes;
                                // Recomputed from the running byte count after each chunk; after
                                // three full reads of 2048 bytes it is round(6144 / 1024) = 6.
                                Parcial = Math.Round(currentDownload / 1024,0);
                                bytes = sr.Read(buffer, 0, buffLength);
                            }
                        }
                    }
                }
                else
                {
                    Application.DoEvents();

                    // Prepare a Web request
                    WebRequest MyRequest = WebRequest.Create(FileToDowload);

                    // Send the web request and get the response
                    WebResponse MyResponse = MyRequest.GetResponse();

                    // Define a bufferr to hold the data as the response is
                    // received
                    int buffLength = 2048;
                    byte[] buffer = new byte[buffLength];

                    // Discover the size of the file
                    double fileSize = MyResponse.ContentLength;
                    int bytes;
                    double currentDownload = 0.0;

                    // Here fileSize is a double, so the division keeps the fraction; 5000 bytes
                    // gives about 4.88.
                    Total = fileSize / 1024;
                    Parcial = 0;

                    if (File.Exists(PathDestiny))
                    {
                        File.Delete(PathDestiny);
                    }
                    StreamWriter NuevoArchivo = new StreamWriter(@PathDestiny, false, System.Text.Encoding.Default);
                    NuevoArchivo.Close();

                    using (FileStream fs = new FileStream(@PathDestiny, FileMode.Open, FileAccess.Write, FileShare.None))
                    {
                        using (Stream sr = MyResponse.GetResponseStream())
                        {

                            bytes = sr.Read(buffer, 0, buffLength);

                            // Parcial grows by each chunk's size in KB, so two full 2048-byte
                            // chunks add 2.0.
                            while (bytes != 0)
                            {
                                // Write the data to the local file
                                fs.Write(buffer, 0, bytes);

                                // Report some progress.
                                Parcial = Parcial + (bytes / 1024.0);
                                bytes = sr.Read(buffer, 0, buffLength);
                                Application.DoEvents();
                            }

                        }
                    }
                }

                // sError is cleared before Procesando, so by the time the UI loop stops waiting it
                // reads the final error state for this file.
                Global.Genera_Log("INFO: Descarga completa del archivo " + NombreArchivo, 0);
                Global.sError = "";
                Procesando = false;
            }
            catch (Exception Ex)
            {
                // Set before Procesando is cleared, so the waiting UI loop finds the message when
                // it resumes.
                Global.sError = Ex.Message;
                // La descarga fallida no deja el archivo vacio o incompleto para procesarse
                if (File.Exists(Global.CARPETA_DESCARGA + "\\" + NombreArchivo)) { File.Delete(Global.CARPETA_DESCARGA + "\\" + NombreArchivo); }
                Procesando = false;
            }
        }

        /// <summary>
        /// Runs two passes on the UI thread. The first downloads every file unless SOLO_PROCESAR is
        /// "SI"; the second validates and loads each file. Each pass waits on its worker with a
        /// DoEvents loop, so the form, the timer and the tray menu keep responding.
        /// </summary>
        public void IniciaProcesos()
        {
            // Minimizing raises Resize, which hides the form, so the run continues from the tray.
            WindowState = FormWindowState.Minimized;
            // With an empty list the run is logged and the form closed. Procesando is still false
            // here, so FormClosing does not veto the close.
            if (Global.Coleccion.Count < 1)
            {
                Global.Cancelar = true;

                Global.Genera_Log("ERROR: Debe especificar al menos un archivo para la descarga", 0);
                Close();

                return;
            }

            for (int i = 0; i <= Global.Coleccion.Count - 1; i++)
            {
                // When SOLO_PROCESAR is "SI", downloads are skipped and the second pass uses
                // whatever files are already in the download folder.
                if (Global.SOLO_PROCESAR != "SI")
                {
                    Procesando = true;
                    Tiempo.Enabled = true;
                    Tiempo.Start();
                    NombreArchivo = "";
                    // The thread reads NombreArchivo only after Start, and the name is assigned
                    // below before that, so building the thread first is fine.
                    Thread Tarea = new Thread(DownloadFTPSincronico);
                    Total = 0;
                    Parcial = 0;
                    txtBarra.Visible = true;
                    txtBarra.Text = "";

                    NombreArchivo = Global.Coleccion[i].Archivo;
                    niBandeja.ShowBalloonTip(5000, "DescargaPro", "Descargando archivo " + NombreArchivo, ToolTipIcon.Info);
                    txtEstado.Text = "Descargardo archivo " + NombreArchivo;

                    Tarea.Start();

                    // Busy-wait loop. Each pass refreshes the label and pumps messages, which lets
                    // FormClosing set Global.Cancelar when the user closes the form mid-download.
                    while (Procesando)
                    {
                        // The "#,#00" format gives group separators and at least two digits, so
                        // 1234 shows as "1,234" and 5 shows as "05".
                        txtBarra.Text = "Descargando: " + Parcial.ToString("#,#00") + " KB de " + Total.ToString("#,#00") + " KB";
                        Application.DoEvents();
                        if (Global.Cancelar)
                        {
                            txtBarra.Visible = false;
                            // After stopping the worker, Procesando is cleared so that the Close
                            // call passes FormClosing.
                            Tarea.Abort();
                            Procesando = false;
                            Close();
                            return;
                        }
                    }
                    
                    txtBarra.Visible = false;
                    // A non-empty sError means the worker's catch ran, which also deleted the
                    // partial file. The second pass then reports that file as not downloaded.
                    if (Global.sError != "")
                    {
                        Global.Genera_Log("ERROR: " + Global.sError, 0);
                    }
                    else
                    {
                        txtEstado.Text = "";
                    }
                }
                // Cleared on every iteration, including when downloads are skipped, so no stale
                // message reaches the next file.
                Global.sError = "";
                Tiempo.Stop();
                Tiempo.Enabled = false;
            }

            // Second pass: each file is validated, skipped if its table was loaded recently, and
            // otherwise loaded on a worker thread.
            for (int i = 0; i <= Global.Coleccion.Count - 1; i++)
            {
                Indice = i;
                NombreArchivo = Global.Coleccion[Indice].Archivo;

                niBandeja.ShowBalloonTip(5000, "DescargaPro", "Procesando archivo " + NombreArchivo, ToolTipIcon.Info);
                txtEstado.Text = "Validando datos del archivo " + NombreArchivo;
                // The checks run in order (table, prefix, separator), and the first missing value
                // logs an error and skips the file. A prefix is required even when the load goes
                // through BULK INSERT.
                if (Global.Coleccion[Indice].Tabla.Trim() == "")
                {
                    Global.Genera_Log("ERROR: Falta el nombre de la tabla del archivo " + NombreArchivo + ".", 0);
                }
                else if (Global.Coleccion[Indice].Prefijo.Trim() == "")
                {
                    Global.Genera_Log("ERROR: Falta el prefijo de tabla del archivo " + NombreArchivo + ".", 0);
                }
                else if (Global.Coleccion[Indice].Separador.Trim() == "")
                {
                    Global.Genera_Log("ERROR: Falta el separador de datos del archivo " + NombreArchivo + ".", 0);
                }
                else
                {
                    // Verifica_Actualizacion also returns false when its query fails, so a
                    // database error leads to a load attempt rather than a skip.
                    if (Verifica_Actualizacion(Global.Coleccion[Indice].Tabla) == true)
                    {
                        Global.Genera_Log("INFO: La tabla " + Global.Coleccion[Indice].Tabla + " ya esta actualizada.", 0);
                    }
                    else
                    {
                        string PathDestiny = Global.CARPETA_DESCARGA + "\\" + NombreArchivo;
                        // A missing file is how a failed download shows up here, because the
                        // download's catch deletes it.
                        if (File.Exists(PathDestiny) == false)
                        {
                            Global.Genera_Log("ERROR: El archivo " + NombreArchivo + " no se descargo correctamente.", 0);
                        }
                        else
                        {
                            Procesando = true;
                            Tiempo.Enabled = true;
                            Tiempo.Start();
                            Total = 0;
                            Parcial = 0;
                            Thread Tarea = new Thread(ProcesaArchivo);

                            txtEstado.Text = "Procesando archivo " + NombreArchivo;

                            // Si la actualizacion se hace lina * linea se habilita la barra de proceso
                            if (Global.METODO_GUARDADO == "LINEA")
                            {
                                txtBarra.Visible = true;
                            }

                            Tarea.Start();
                            while (Procesando)
                            {
                                // Printed without formatting. While Modificar_Linea runs, Total
                                // counts lines and Parcial stays 0; Parcial then rises as rows are
                                // inserted.
                                txtBarra.Text = "Registros: " + Parcial.ToString() + " de " + Total.ToString();
                                Application.DoEvents();
                                if (Global.Cancelar)
                                {
                                    txtBarra.Visible = false;
                                    Tarea.Abort();
                                    Procesando = false;
                                    Close();
                                    return;
                                }
                            }
                            txtBarra.Visible = false;

                            if (Global.sError != "")
                            {
                                Global.Genera_Log("ERROR: " + Global.sError, 0);
                            }
                            else
                            {
                                txtEstado.Text = "";
                            }
                        }
                    }
                }
                Global.sError = "";
            }

            // Procesando is false by this point, so FormClosing lets the form close once every
            // file is handled.
            Close();
        }

        // ******************* Procesar datos descargados *******************

        private void ProcesaArchivo()
        {
            // Runs on the worker thread: first cleans the downloaded file, then loads it. Each
            // step's failure is logged here and sError is cleared, so IniciaProcesos sees an empty
            // sError and does not log it a second time.
            try
            {
                string PathDestiny = Global.CARPETA_DESCARGA + "\\" + NombreArchivo;

                // When MODIFICAR is "1", the streaming cleaner runs through a temporary file and
                // also sets Total to the line count. Otherwise Modificar reads the whole file into
                // memory.
                if (Global.MODIFICAR == "1") 
                {
                    if (Modificar_Linea(PathDestiny) == false)
                    {
                        Global.Genera_Log("ERROR: ProcesaArchivo() - " + Global.sError, 0);
                        Global.sError = "";
                        Procesando = false;
                        return;
                    }
                }
                else if (Modificar(PathDestiny) == false)
                {
                    Global.Genera_Log("ERROR: ProcesaArchivo() - " + Global.sError, 0);
                    Global.sError = "";
                    Procesando = false;
                    return;
                }
                
                // "ARCHIVO" selects BULK INSERT; any other value loads row by row with
                // parameterized INSERTs.
                if (Global.METODO_GUARDADO == "ARCHIVO")
                {
                    if(Bulk_Insert(PathDestiny, Global.Coleccion[Indice].Tabla, Global.Coleccion[Indice].Separador) == false)
                    {
                        Global.Genera_Log("ERROR: ProcesaArchivo() - " + Global.sError, 0);
                        Global.sError = "";
                        Procesando = false;
                        return;
                    }
                }
                else
                {
                    if (Line_Insert_x_Line(PathDestiny, Global.Coleccion[Indice].Tabla, Global.Coleccion[Indice].Separador, Global.Coleccion[Indice].Prefijo) == false)
                    {
                        Global.Genera_Log("ERROR: ProcesaArchivo() - " + Global.sError, 0);
                        Global.sError = "";
                        Procesando = false;
                        return;
                    }
                }

                Global.Genera_Log("INFO: Archivo " + NombreArchivo + " procesado con exito.", 0);
                Global.sError = "";
                Procesando = false;
            }

            catch (Exception Ex)
            {
                // Exceptions raised outside the helpers stay in sError for IniciaProcesos to log.
                Global.sError = Ex.Message;
                Procesando = false;
            }
        }

        /// <summary>
        /// Empties the table and has SQL Server read the file itself. BULK INSERT resolves the path
        /// on the database server, so sPath must be reachable from that server. Returns false with
        /// sError set on any failure.
        /// </summary>
        private bool Bulk_Insert(string sPath, string Tabla, string Separador)
        {
            string Query;
            SqlDataReader myReader;
            object TotalFilas;
            long SizeFile;

            try
            {
                // The connection lives in the shared Global.Conexion.Conn and is disposed when the
                // using block ends. Global.Conexion.Comando is replaced for each statement.
                using (Global.Conexion.Conn = new SqlConnection(Global.STRING_CON))
                {
                    Global.Conexion.Conn.Open();

                    try
                    {
                        // TRUNCATE and the load are not in a transaction, so if the BULK INSERT
                        // below fails the table is left empty.
                        Global.Conexion.Comando = new SqlCommand("TRUNCATE TABLE " + Tabla, Global.Conexion.Conn);
                        Global.Conexion.Comando.ExecuteNonQuery();

                        Query = "";
                        Query += "BULK INSERT " + Tabla + " ";
                        // Single quotes are doubled so the path and separator fit inside T-SQL
                        // string literals; O'Brien becomes O''Brien.
                        Query += "FROM '" + sPath.Replace("'", "''") + "' ";
                        Query += "WITH ";
                        Query += "( ";
                        Query += "    BATCHSIZE = 1000, ";
                        Query += "    FIELDTERMINATOR = '" + Separador.Replace("'", "''") + "', ";
                        // FIRSTROW = 2 skips the header line, which in row-by-row mode supplies
                        // the column names. BATCHSIZE commits every 1000 rows.
                        Query += "    FIRSTROW = 2 ";
                        Query += ") ";

                        Global.Conexion.Comando = new SqlCommand(Query, Global.Conexion.Conn);
                        // A timeout of 0 removes the time limit, so large files are not cut off by
                        // the default command timeout.
                        Global.Conexion.Comando.CommandTimeout = 0;
                        Global.Conexion.Comando.ExecuteNonQuery();

                        Query = "";
                        Query += "SELECT COUNT(*) as Total FROM " + Tabla + " ";
                        Global.Conexion.Comando = new SqlCommand(Query, Global.Conexion.Conn);
                        Global.Conexion.Comando.CommandTimeout = 0;
                        // COUNT(*) gives the rows actually in the table after the load, and that
                        // figure is what gets logged, not the file's line count.
                        myReader = Global.Conexion.Comando.ExecuteReader();
                        myReader.Read();
                        TotalFilas = myReader.GetValue(0);

                        // Size in bytes; SizeFile / 1024 below is long division, so 10000 bytes
                        // logs as 9.
                        SizeFile = new System.IO.FileInfo(sPath).Length;
                        myReader.Close();

                        //Actualiza el log.
                        Query = "";
                        Query += "INSERT INTO Log_Actualizacion( ";
                        Query += "    La_Tabla, ";
                        Query += "    La_Fecha, ";
                        Query += "    La_Total_Registros, ";
                        Query += "    La_Size_Archivo ";
                        Query += ")VALUES( ";
                        Query += "    @Tabla,";
                        Query += "    GetDate()," ;
                        // The row count and size are inserted as number literals, and the table
                        // name as a parameter. GETDATE() sets La_Fecha, which
                        // Verifica_Actualizacion later compares with the current time.
                        Query += "    " + TotalFilas+ ",";
                        Query += "    " + (SizeFile / 1024) + " ";
                        Query += ")";

                        Global.Conexion.Comando = new SqlCommand(Query, Global.Conexion.Conn);
                        Global.Conexion.Comando.Parameters.AddWithValue("@Tabla", Tabla);
                        Global.Conexion.Comando.ExecuteNonQuery();
                    }
                    catch (Exception Ex)
                    {
                        Global.sError = "Bulk_Insert() - " + Ex.Message;
                        return false;
                    }
                }

                return true;
            }
            catch (Exception Ex)
            {
                Global.sError = "Bulk_Insert() - " + Ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Reads the header line and turns each field into a column name using the prefix, then
        /// looks up each column's type. It truncates the table, inserts each data line as a
        /// parameterized INSERT, and records the load in Log_Actualizacion. Returns false with
        /// sError set, tagged with the row number, on failure.
        /// </summary>
        private bool Line_Insert_x_Line(string sPath, string Tabla, string Separador, string Prefijo)
        {
            string Query;
            string[] EncabezadosArchivo;
            string[] TiposCampo;
            string[] linea;
            SqlDataReader myReader;
            StreamReader sr = null;
            int i;
            int x;
            int z;
            object TotalFilas;
            long SizeFile;

            try
            {
                sr = new StreamReader(sPath, System.Text.Encoding.Default);

                // The first line must be the header. For an empty file ReadLine returns null, the
                // Split throws, and the outer catch reports it.
                string linea0 = sr.ReadLine();
                // char.Parse requires Separador to be exactly one character; a value such as "||"
                // throws a FormatException, which the outer catch turns into false.
                EncabezadosArchivo = linea0.Split(char.Parse(Separador));
                if (EncabezadosArchivo.Length == 0)
                {
                    Global.sError = "Line_Insert_x_Line() - No se pudo cargar los encabezados del archivo " + NombreArchivo + ".";
                    return false;
                }

                // Obtengo el nombre de cada campo de la tabla
                for (i = 0; i < EncabezadosArchivo.Length; i++)
                {
                    // With prefix "Cli" and header field "Nombre", the column becomes
                    // "Cli_Nombre".
                    EncabezadosArchivo[i] = Prefijo + "_" + EncabezadosArchivo[i];
                }

                Query = "";
                Query += "INSERT INTO " + Tabla + " ( ";
                for (x = 0; x < EncabezadosArchivo.Length; x++)
                {
                    if (x == EncabezadosArchivo.Length - 1)
                    {
                        // Square brackets quote each identifier, and any "]" inside a name is
                        // doubled so it stays inside the quotes.
                        Query += "[" + EncabezadosArchivo[x].Replace("]", "]]") + "]";
                    }
                    else
                    {
                        Query += "[" + EncabezadosArchivo[x].Replace("]", "]]") + "], ";
                    }
                }
                Query += " ) VALUES ( ";
                string Query2 = "";

                // Parcial is the 1-based number of the data row being inserted, counting only rows
                // that are not skipped. A failure on the first data row reports 1.
                Parcial = 1;

                // Obtiene el tipo de campo de cada columna de la tabla
                TiposCampo = new string[EncabezadosArchivo.Length];
                for (z = 0; z < EncabezadosArchivo.Length; z++)
                {
                    // Each lookup opens its own connection. A column that does not exist yields
                    // "", which falls into the default case below.
                    TiposCampo[z] = Get_Tipo_Campo(Tabla, EncabezadosArchivo[z]);
                }


                using (Global.Conexion.Conn = new SqlConnection(Global.STRING_CON))
                {
                    Global.Conexion.Conn.Open();
                    try
                    {
                        Global.Conexion.Comando = new SqlCommand("TRUNCATE TABLE " + Tabla, Global.Conexion.Conn);
                        Global.Conexion.Comando.ExecuteNonQuery();

                        // DATEFORMAT applies to this session, so date strings sent as text convert
                        // to datetime columns in year-month-day order.
                        Global.Conexion.Comando = new SqlCommand("SET DATEFORMAT YMD", Global.Conexion.Conn);
                        Global.Conexion.Comando.ExecuteNonQuery();

                        while (!sr.EndOfStream)
                        {                         
                            Query2 = sr.ReadLine();

                            // Esta linea es para optener el valor limpio sin retur carriege
                            Query2 = Query2.Replace("\r", "");

                            linea = Query2.Split(char.Parse(Separador));
                            if (linea.Length == 0)
                            {
                                Global.Genera_Log("ERROR: No se pudo obtener lo datos de la linea " + Parcial.ToString(), 0);
                                continue;
                            }

                            // Lines with fewer fields than headers are skipped without advancing
                            // Parcial. Fields beyond the header count are ignored.
                            if (EncabezadosArchivo.Length > linea.Length)
                            {
                                continue;
                            }

                            Query2 = "";
                            // A new command for each row, so the @p0..@pN parameters of the
                            // previous row do not pile up.
                            Global.Conexion.Comando = new SqlCommand("", Global.Conexion.Conn);
                            for (i = 0; i < EncabezadosArchivo.Length; i++)
                            {
                                // Each value is sent as a trimmed string, and SQL Server converts
                                // it to the column's type on insert.
                                Global.Conexion.Comando.Parameters.AddWithValue("@p" + i, linea[i].Trim());
                                // Every case appends the same placeholder, with a comma after all
                                // but the last, so three columns give "@p0, @p1, @p2 ".
                                switch (TiposCampo[i])
                                {
                                    case "nvarchar":
                                        if (i == EncabezadosArchivo.Length - 1)
                                        {
                                            Query2 += "@p" + i + " ";
                                        }
                                        else
                                        {
                                            Query2 += "@p" + i + ", ";
                                        }
                                        // continue applies to the enclosing for loop and moves on
                                        // to the next column.
                                        continue;

                                    case "datetime":
                                        if (i == EncabezadosArchivo.Length - 1)
                                        {
                                            Query2 += "@p" + i + " ";
                                        }
                                        else
                                        {
                                            Query2 += "@p" + i + ", ";
                                        }
                                        continue;

                                    case "numeric":
                                        if (i == EncabezadosArchivo.Length - 1)
                                        {
                                            Query2 += "@p" + i + " ";
                                        }
                                        else
                                        {
                                            Query2 += "@p" + i + ", ";
                                        }
                                        continue;
                                        
                                    case "decimal":
                                        if (i == EncabezadosArchivo.Length - 1)
                                        {
                                            Query2 += "@p" + i + " ";
                                        }
                                        else
                                        {
                                            Query2 += "@p" + i + ", ";
                                        }
                                        continue;

                                    default:
                                        if (i == EncabezadosArchivo.Length - 1)
                                        {
                                            Query2 += "@p" + i + " ";
                                        }
                                        else
                                        {
                                            Query2 += "@p" + i + ", ";
                                        }
                                        continue;
                                
                                }
                            }
                            Query2 += ") ";
                            // Joins the INSERT column list, built once before the loop, with this
                            // row's VALUES list.
                            Query2 = Query + Query2;
                            Global.Conexion.Comando.CommandText = Query2;

                            Global.Conexion.Comando.ExecuteNonQuery();
                            Parcial++;
                        }

                        Query = "";
                        Query += "SELECT COUNT(*) as Total FROM " + Tabla + " ";
                        Global.Conexion.Comando = new SqlCommand(Query, Global.Conexion.Conn);
                        Global.Conexion.Comando.CommandTimeout = 0;
                        myReader = Global.Conexion.Comando.ExecuteReader();
                        myReader.Read();
                        TotalFilas = myReader.GetValue(0);

                        SizeFile = new System.IO.FileInfo(sPath).Length;
                        myReader.Close();

                        //Actualiza el log.
                        Query = "";
                        Query += "INSERT INTO Log_Actualizacion( ";
                        Query += "    La_Tabla, ";
                        Query += "    La_Fecha, ";
                        Query += "    La_Total_Registros, ";
                        Query += "    La_Size_Archivo ";
                        Query += ")VALUES( ";
                        Query += "    @Tabla,";
                        Query += "    GetDate()," ;
                        Query += "    " + TotalFilas + ",";
                        Query += "    " + (SizeFile / 1024) + " ";
                        Query += ")";

                        Global.Conexion.Comando = new SqlCommand(Query, Global.Conexion.Conn);
                        Global.Conexion.Comando.Parameters.AddWithValue("@Tabla", Tabla);
                        Global.Conexion.Comando.ExecuteNonQuery();
                    }
                    catch (Exception Ex)
                    {
                        // The catch returns from inside the using block, which still disposes the
                        // connection; the finally below closes the reader.
                        Global.sError = "Line_Insert_x_Line(" + Parcial + ") - " + Ex.Message;
                        return false;
                    }
                }
                sr.Close();
                return true;
            }
            catch (Exception Ex)
            {
                Global.sError = "Line_Insert_x_Line(" + Parcial + ") - " + Ex.Message;
                return false;
            }
            finally
            {
                // Runs on every path, including the early return and the success path where sr was
                // already closed.
                if (sr != null) { sr.Close(); }
            }
        }

        // Obtiene el tipo de campo de la tabla
        private string Get_Tipo_Campo(string Tabla, string Campo)
        {
            // Returns the declared SQL type name of a column from the catalog views, or "" when no
            // row matches or the query fails (with the message in sError). Tables are matched by
            // name only, and only the first row read is used.
            string Resultado;
            string Query;
            SqlDataReader myReader;

            try
            {
                Resultado = "";
                using (SqlConnection conn = new SqlConnection(Global.STRING_CON))
                {
                    conn.Open();

                    Query = "";
                    Query += "SELECT ty.name ";
                    Query += "FROM sys.objects ob ";
                    Query += "    INNER JOIN sys.columns co ON ob.object_id = co.object_id ";
                    Query += "    INNER JOIN sys.types ty ON co.system_type_id = ty.system_type_id AND co.user_type_id = ty.user_type_id ";
                    Query += "WHERE ob.name = @Tabla AND ";
                    Query += "    co.name = @Campo ";
                    SqlCommand Cmd = new SqlCommand(Query, conn);
                    Cmd.Parameters.AddWithValue("@Tabla", Tabla);
                    Cmd.Parameters.AddWithValue("@Campo", Campo);
                    myReader = Cmd.ExecuteReader();
                    if (myReader.Read())
                    {
                        Resultado = myReader.GetString(0);
                    }
                    myReader.Close();
                    conn.Close();
                }

                return Resultado;
            }
            catch (Exception Ex)
            {
                Global.sError = Ex.Message;
                return "";
            }
        }

        /// <summary>
        /// Reads the whole file, drops blank lines, removes one trailing "|", and writes the file
        /// back with "\r\n" line endings. Returns false with sError set on failure.
        /// </summary>
        private bool Modificar(string sPath)
        {
            StreamReader sr = null;
            StreamWriter sw = null;
            string[] lineas;
            int i;

            try
            {
                if (File.Exists(sPath) == false)
                {
                    Global.sError = "Modificar() - El archivo " + NombreArchivo + " no existe.";
                    return false;
                }

                //Lee todo el archivo
                sr = new StreamReader(@sPath, System.Text.Encoding.Default);
                string str = sr.ReadToEnd();
                // Splitting on '\n' and then removing '\r' handles both "\r\n" and "\n" line
                // endings.
                lineas = str.Split('\n');
                sr.Close();

                System.IO.File.Delete(@sPath);

                sw = new StreamWriter(@sPath, false, System.Text.Encoding.Default);
                for (i = 0; i < lineas.Length; i++)
                {
                    // Linea
                    if (lineas[i].Replace("\r", "").Trim() != "")
                    {
                        // Only a literal "|" is removed, whatever the configured Separador is;
                        // "a|b|" becomes "a|b". Lines that are blank after removing '\r' are
                        // dropped.
                        lineas[i] = lineas[i].Replace("\r", "");
                        // Si la linea termina con el separador
                        if (lineas[i].Substring(lineas[i].Length - 1) == "|")
                        {
                            //Quita el separador final
                            lineas[i] = lineas[i].Substring(0, lineas[i].Length - 1);
                        }
                        sw.Write(lineas[i].Replace("\r", "") + "\r\n");
                    }
                }
                sw.Close();
                return true;
            }
            catch (Exception Ex)
            {
                Global.sError = Ex.Message;
                return false;
            }
            finally
            {
                if (sr != null) { sr.Close(); }
                if (sw != null) { sw.Close(); }
            }
        }

        /// <summary>
        /// Streams the file line by line into sPath + "_tmp", dropping blank lines and one trailing
        /// "|", and then replaces the original with the temporary file. Total ends up as the number
        /// of lines read.
        /// </summary>
        private bool Modificar_Linea(string sPath)
        {
            StreamReader sr = null;
            StreamWriter sw = null;
            try
            {
                if (File.Exists(sPath) == false)
                {
                    Global.sError = "Modificar() - El archivo " + NombreArchivo + " no existe.";
                    return false;
                }

                string PathDestiny = sPath + "_tmp";
                sr = new StreamReader(@sPath, System.Text.Encoding.Default);
                sw = new StreamWriter(@PathDestiny, false, System.Text.Encoding.Default);

                string linea;
                Total = 0;
                while (!sr.EndOfStream)
                {
                    // ReadLine already strips the line terminator; the Replace calls remove any
                    // stray '\r' left in the text.
                    linea = sr.ReadLine();
                    // Limpia el retu de line
                    linea = linea.Replace("\r\n", "");
                    // Limpia el retu de line
                    linea = linea.Replace("\r", "");

                    if (linea.Trim() != "")
                    {
                        // Si la linea termina con el separador
                        if (linea.Substring(linea.Length - 1) == "|")
                        {
                            //Quita el separador final
                            linea = linea.Substring(0, linea.Length - 1);
                        }
                        sw.WriteLine(linea);
                    }
                    // Blank lines are counted too, so Total can be larger than the number of rows
                    // later inserted.
                    Total++;
                }
                sr.Close();
                sw.Close();

                //Reemplaza el archivo origen con el archivo modificado, luego elimina el archivo temporal para ahorrar espacio en el equipo
                if (File.Exists(PathDestiny))
                {
                    // The original is deleted first because File.Move throws when the destination
                    // already exists.
                    if (File.Exists(sPath))
                    {
                        File.Delete(sPath);
                    }
                    File.Move(PathDestiny, sPath);
                }
                return true;

            }
            catch (Exception Ex)
            {
                Global.sError = Ex.Message;
                return false;
            }
            finally
            {
                if (sr != null) { sr.Close(); }
                if (sw != null) { sw.Close(); }
            }
        }

        /// <summary>
        /// The designer starts the interval at 1000 ms; the first tick while busy changes it to 100
        /// ms, about ten frames per second. Frames step forward through 1 to 8, and once Cancelar
        /// is set they step backward, going from 1 to 8.
        /// </summary>
        private void Tiempo_Tick(object sender, System.EventArgs e)
        {
            if (Procesando == true)
            {
                Tiempo.Interval = 100;
                // The key "Img" + n + ".bmp" matches the names set on ListaP's images in
                // InitializeComponent.
                this.pbSELRERIO.Image = this.ListaP.Images["Img" + iGiros.ToString() + ".bmp"];
                if (!Global.Cancelar)
                {

                    iGiros++;
                    if (iGiros > 8)
                    {
                        iGiros = 1;
                    }
                }
                else
                {
                    iGiros = iGiros - 1;
                    if (iGiros < 1)
                    {
                        iGiros = 8;
                    }
                }
                Application.DoEvents();
            }
        }

        private void frmPrincipal_Load(object sender, EventArgs e)
        {

        }

        private void frmPrincipal_Shown(object sender, EventArgs e)
        {
            // The title shows Global.CON_SERVER each time the form is shown.
            this.Text = "DescargaPRO (" + Global.CON_SERVER + ")";
            if (PrimeraVez)
            {
                PrimeraVez = false;
                IniciaProcesos();
            }
        }

        private void frmPrincipal_FormClosing(object sender, FormClosingEventArgs e)
        {
            // While a worker runs, the close is vetoed and Cancelar is raised. The polling loop
            // then stops the worker, clears Procesando and calls Close again, and that second
            // close succeeds.
            if (Procesando)
            {
                Global.Cancelar = true;
                e.Cancel = true;
            }
        }

        /// <summary>
        /// Returns true when Log_Actualizacion has a row for the table dated less than 12 hours
        /// ago. DATEDIFF counts hour boundaries crossed, so from 10:59 to 22:01 it gives 12 and the
        /// table is not treated as recent. Returns false on a query error.
        /// </summary>
        private bool Verifica_Actualizacion(string La_Tabla)
        {
            SqlDataReader myReader;
            string Query;

            try
            {
                using (Global.Conexion.Conn = new SqlConnection(Global.STRING_CON))
                {
                    Global.Conexion.Conn.Open();
                    Query = "";

                    Query += "SELECT * ";
                    Query += "FROM Log_Actualizacion ";
                    Query += "WHERE La_Tabla = @La_Tabla AND ";
                    Query += "    DATEDIFF(HOUR,La_Fecha,GETDATE()) < 12 ";

                    Global.Conexion.Comando = new SqlCommand(Query, Global.Conexion.Conn);
                    Global.Conexion.Comando.Parameters.AddWithValue("@La_Tabla", La_Tabla);
                    myReader = Global.Conexion.Comando.ExecuteReader();
                    if (myReader.Read())
                    {
                        myReader.Close();
                        return true;
                    }

                    myReader.Close();
                }

                return false;
            }
            catch (Exception Ex)
            {
                Global.sError = "Verifica_Actualizacion() - " + Ex.Message;
                return false;
            }
        }

        // ******* BANDEJA DEL SISTEMA *******
        private void niBandeja_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            // A double click on the tray icon brings back the form hidden by frmPrincipal_Resize.
            this.Show();
            WindowState = FormWindowState.Normal;
        }

        private void frmPrincipal_Resize(object sender, EventArgs e)
        {
            // Hiding on minimize leaves the form only in the tray; the tray icon or its menu
            // brings it back.
            if (WindowState == FormWindowState.Minimized)
            {
                this.Hide();
            }
        }

        private void niBandeja_MouseUp(object sender, MouseEventArgs e)
        {

        }

        private void niBandeja_MouseClick(object sender, MouseEventArgs e)
        {
            
        }

        private void restaurarTSMI_Click(object sender, EventArgs e)
        {
            //  Si la aplicación está minimizada, la restaura
            if (!this.Visible)
            {
                // Acts only when the form is hidden, so choosing Restaurar while the window is
                // visible does nothing.
                this.Show();
                WindowState = FormWindowState.Normal;
            }
        }

        private void salirTSMI_Click(object sender, EventArgs e)
        {
            // Close goes through FormClosing, so during work this requests cancellation instead of
            // closing at once.
            Close();
        }
        // ******* BANDEJA DEL SISTEMA *******

    }
}
