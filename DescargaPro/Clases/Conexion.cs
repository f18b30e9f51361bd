/*
 * Holds a SQL Server connection and command that other code shares, and stores the text of the
 * last failure in sError instead of throwing.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace DescargaPro.Clases
{
    public class Conexion
    {
        public SqlConnection Conn;
        public SqlCommand Comando;
        public bool TransIniciada;
        public string sError;

        /// <summary>
        /// Only tests that the connection string works: it opens a new connection from
        /// Global.STRING_CON and closes it straight away, so true leaves Conn closed. Any exception
        /// returns false and puts the message in sError.
        /// </summary>
        public bool Iniciar()
        {
            try
            {
                Conn = null;
                Conn = new SqlConnection(Global.STRING_CON);
                Conn.Open();

                if (Conn.State == ConnectionState.Open)
                {
                    Conn.Close();
                    return true;
                }

                return false;
            }
            catch (Exception ex)
            {
                sError = "Iniciar() - " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Closes Conn. Any exception, including one from a Conn that was never assigned, is
        /// reported through sError and false.
        /// </summary>
        public bool Cerrar()
        {
            try
            {
                Conn.Close();
                return true;
            }
            catch (Exception ex)
            {
                sError = "Cerrar() - " + ex.Message;
                return false;
            }
        }
    }
}
