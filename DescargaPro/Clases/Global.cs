/*
 * Process-wide state and helpers: static fields hold the paths, the connection parts, the download
 * options and the file list, which other code fills before use, and sError keeps the last failure
 * text. Genera_Log appends timestamped lines to one log file per day under APP_PATH. Validar_Base
 * depends on STRING_CON and an already assigned Conexion object. It creates the configured
 * database if it is absent. Then, inside one transaction, it creates each table scripted in the
 * SQL_ constants only when sys.objects does not list it yet.
 */
using System;
using System.IO;
using System.Data;
using System.Data.SqlClient;
using System.Collections.Generic;

namespace DescargaPro.Clases
{
    public static class Global
    {
        /// <summary>
        /// Each failure in Genera_Log or Validar_Base overwrites this value, so it holds only the
        /// most recent message.
        /// </summary>
        public static string sError;

        public static string INI_PATH;
        public static string APP_PATH;

        public static string CON_SERVER;
        public static string CON_USER_ID;
        public static string CON_PASSWORD;
        public static string CON_DATABASE;
        public static string CON_TIME_OUT;

        public static string FTP_SERVER;
        public static string CARPETA_DESCARGA;
        public static string SOLO_PROCESAR;
        public static string METODO_GUARDADO;
        public static string MODIFICAR;

        public static string METODO;
        public static bool OK;
        public static bool Cancelar = false;
        public static List<Archivos> Coleccion;
        public static Clases.Conexion Conexion;
        /// <summary>
        /// Read by Conexion.Iniciar and Validar_Base; Validar_Base stops with an error when it is
        /// empty.
        /// </summary>
        public static string STRING_CON;

        /// <summary>
        /// One batch that creates the update-log table with an identity primary key and indexes on
        /// table, date, and table plus date. Validar_Base runs it as a single command.
        /// </summary>
        public const string SQL_LA = @"   CREATE TABLE [Log_Actualizacion] (        [La_ID] Numeric(18,0) NOT NULL IDENTITY(1,1),        [La_Tabla] Nvarchar(50) NOT NULL,        [La_Fecha] Datetime NOT NULL,        [La_Total_Registros] DECIMAL(18,9) NOT NULL,        [La_Size_Archivo] DECIMAL(18,9) NOT NULL,    Constraint [PK_Log_Actualizacion] Primary Key  ([La_ID])    )    Create Index [Ix_Log_Actualizacion_Tabla]  ON [Log_Actualizacion] ([La_Tabla] )     Create Index [Ix_Log_Actualizacion_Fecha]  ON [Log_Actualizacion] ([La_Fecha] )     Create Index [Ix_Log_Actualizacion_Tabla_Fecha]  ON [Log_Actualizacion] ([La_Tabla],[La_Fecha] )  ";

        /// <summary>
        /// This table has no primary key, only lookup indexes on serial number, RFC, and the two
        /// together.
        /// </summary>
        public const string SQL_SS = @"   CREATE TABLE [Sat_Sellos]    (        [Ss_no_serie] Nvarchar(50) NOT NULL,        [Ss_fec_inicial_cert] Datetime NOT NULL,        [Ss_fec_final_cert] Datetime NOT NULL,        [Ss_RFC] Nvarchar(20) NOT NULL,        [Ss_edo_certificado] Nvarchar(10) NOT NULL,    )    Create Index [Ix_Sat_Sellos_Serie]  ON [Sat_Sellos] ([Ss_no_serie] )     Create Index [Ix_Sat_Sellos_RFC]  ON [Sat_Sellos] ([Ss_RFC] )     Create Index [Ix_Sat_Sellos_Serie_RFC]  ON [Sat_Sellos] ([Ss_no_serie] ,[Ss_RFC] )  ";

        /// <summary>
        /// Indexed on RFC, on series, and on the two together, with no primary key.
        /// </summary>
        public const string SQL_SFC = @"   CREATE TABLE [Sat_Folios_CFD]    (        [Sfc_RFC] Nvarchar(20) NOT NULL,        [Sfc_NoAprobacion] Numeric(18,0) NOT NULL,        [Sfc_AnoAprobacion] Numeric(18,0) NOT NULL,        [Sfc_Serie] Nvarchar(10) NOT NULL,        [Sfc_FolioInicial] Numeric(18,0) NOT NULL,        [Sfc_FolioFinal] Numeric(18,0) NOT NULL,    )    Create Index [Ix_Sat_Folios_CFD_RFC]  ON [Sat_Folios_CFD] ([Sfc_RFC] )     Create Index [Ix_Sat_Folios_CFD_Serie]  ON [Sat_Folios_CFD] ([Sfc_Serie] )    Create Index [Ix_Sat_Folios_CFD_RFC_Serie]  ON [Sat_Folios_CFD] ([Sfc_RFC] ,[Sfc_Serie] ) ";

        /// <summary>
        /// Appends sMsn to LOGS\DescargaPro_&lt;date&gt;.log under APP_PATH, creating the folder
        /// and the file on first use. iTipo 1 frames the line with 100 '=' characters, 2 does the
        /// same and adds a blank line, and any other value writes the bare timestamped line.
        /// Exceptions go into sError, so logging does not throw to the caller.
        /// </summary>
        public static void Genera_Log(string sMsn, int iTipo)
        {
            try
            {
                string sPath_Creacion = APP_PATH + "\\LOGS";

                if (!Directory.Exists(sPath_Creacion))
                {
                    Directory.CreateDirectory(sPath_Creacion);
                }

                // The culture's short date can contain '/' or '\', which are not valid in file
                // names, so both become '-'. A d/M/yyyy date therefore yields
                // DescargaPro_d-M-yyyy.log.
                string sPath_DatosLog = sPath_Creacion + "\\DescargaPro_" + DateTime.Now.ToShortDateString().Replace("\\", "-").Replace("/", "-") + ".log";
                StreamWriter objWriter;

                if (!File.Exists(sPath_DatosLog))
                {
                    objWriter = File.CreateText(sPath_DatosLog);
                }
                else
                {
                    objWriter = File.AppendText(sPath_DatosLog);
                }

                string sLinea = new string('=', 100);

                switch (iTipo)
                {
                    case 1:
                        objWriter.WriteLine(sLinea);
                        objWriter.WriteLine(DateTime.Now.ToString() + " - " + sMsn);
                        objWriter.WriteLine(sLinea);
                        break;
                    case 2:
                        objWriter.WriteLine(sLinea);
                        objWriter.WriteLine(DateTime.Now.ToString() + " - " + sMsn);
                        objWriter.WriteLine(sLinea);
                        objWriter.WriteLine(" ");
                        break;
                    default:
                        objWriter.WriteLine(DateTime.Now.ToString() + " - " + sMsn);
                        break;
                }

                // Closing flushes the buffered lines to the file.
                objWriter.Close();
            }
            catch (Exception ex)
            {
                sError = ex.Message;
            }
        }

        /// <summary>
        /// Returns true once the database and its three tables exist, creating whatever is missing.
        /// On failure it returns false and sets sError. The connection and every command are stored
        /// on the shared Conexion object, so that object must already be assigned.
        /// </summary>
        public static bool Validar_Base()
        {
            try
            {
                // An empty name falls back to MPROARCHIVOS. STRING_CON is not rebuilt here, so the
                // default only changes which database is checked and created.
                if (CON_DATABASE == "") { CON_DATABASE = "MPROARCHIVOS"; }

                if (STRING_CON == "")
                {
                    sError = "Valida_Base() - No se cargo la cadena de conexion.";
                    return false;
                }

                Conexion.Conn = null;

                // The using block disposes the connection on every exit, including the return from
                // the inner catch.
                using (Conexion.Conn = new SqlConnection(STRING_CON))
                {
                    Conexion.Conn.Open();
                    // The database check and CREATE DATABASE run from master, before any
                    // transaction starts, because SQL Server refuses CREATE DATABASE inside a user
                    // transaction.
                    Conexion.Comando = new SqlCommand("USE master", Conexion.Conn);
                    Conexion.Comando.ExecuteNonQuery();

                    Conexion.Comando = new SqlCommand("SELECT null FROM sys.databases WHERE name = @name", Conexion.Conn);
                    Conexion.Comando.Parameters.AddWithValue("@name", CON_DATABASE);
                    SqlDataReader dr = Conexion.Comando.ExecuteReader();

                    if (!dr.Read())
                    {
                        dr.Close();
                        // Closing brackets in the name are doubled so the bracketed identifier
                        // stays whole. For example, the name a]b becomes [a]]b].
                        Conexion.Comando = new SqlCommand("CREATE DATABASE [" + CON_DATABASE.Replace("]", "]]") + "]", Conexion.Conn);
                        Conexion.Comando.ExecuteNonQuery();
                    }

                    // The reader has to be closed before the next command runs on this connection.
                    // Closing it a second time after the branch above already did is harmless.
                    dr.Close();

                    // All three table checks and CREATE scripts share this RepeatableRead
                    // transaction, so a failure in any of them rolls back the tables created
                    // earlier in the same call.
                    SqlTransaction objTran = Conexion.Conn.BeginTransaction(IsolationLevel.RepeatableRead);

                    try
                    {
                        // USE points the following sys.objects queries and CREATE scripts at the
                        // target database. Each command carries objTran because the connection has
                        // a pending local transaction.
                        Conexion.Comando = new SqlCommand("USE [" + CON_DATABASE.Replace("]", "]]") + "]", Conexion.Conn, objTran);
                        Conexion.Comando.ExecuteNonQuery();

                        // Type 'U' matches only user tables, so a view or other object with the
                        // same name is not taken as the table.
                        Conexion.Comando = new SqlCommand("SELECT null FROM sys.objects WHERE name = 'Sat_Sellos' and Type = 'U'", Conexion.Conn, objTran);
                        SqlDataReader drSS = Conexion.Comando.ExecuteReader();

                        if (!drSS.Read())
                        {
                            drSS.Close();
                            Conexion.Comando = new SqlCommand(SQL_SS, Conexion.Conn, objTran);
                            Conexion.Comando.ExecuteNonQuery();
                        }

                        drSS.Close();

                        Conexion.Comando = new SqlCommand("SELECT null FROM sys.objects WHERE name = 'Sat_Folios_CFD' and Type = 'U'", Conexion.Conn, objTran);
                        SqlDataReader drSFC = Conexion.Comando.ExecuteReader();

                        if (!drSFC.Read())
                        {
                            drSFC.Close();
                            Conexion.Comando = new SqlCommand(SQL_SFC, Conexion.Conn, objTran);
                            Conexion.Comando.ExecuteNonQuery();
                        }

                        drSFC.Close();

                        Conexion.Comando = new SqlCommand("SELECT null FROM sys.objects WHERE name = 'Log_Actualizacion' and Type = 'U'", Conexion.Conn, objTran);
                        SqlDataReader drLA = Conexion.Comando.ExecuteReader();

                        if (!drLA.Read())
                        {
                            drLA.Close();
                            Conexion.Comando = new SqlCommand(SQL_LA, Conexion.Conn, objTran);
                            Conexion.Comando.ExecuteNonQuery();
                        }

                        drLA.Close();
                        objTran.Commit();
                        Conexion.Conn.Close();
                        return true;
                    }
                    catch (Exception ex1)
                    {
                        // The rollback removes the tables created in this call. Failures before
                        // the transaction, such as opening the connection or creating the
                        // database, reach the outer catch instead.
                        objTran.Rollback();
                        sError = "Valida_Base() - " + ex1.Message;
                        return false;
                    }
                }
            }
            catch (Exception ex)
            {
                sError = "Valida_Base() - " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Element type of Coleccion; every member is a plain string, including ID.
        /// </summary>
        public class Archivos
        {
            public string ID { get; set; }
            public string Archivo { get; set; }
            public string Tabla { get; set; }
            public string Separador { get; set; }
            public string Prefijo { get; set; }
        }
    }
}
