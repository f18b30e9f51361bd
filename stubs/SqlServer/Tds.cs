// Stand-in de SQL Server: reemplazo sencillo de SQL Server para las pruebas y corridas de este proyecto.
// Este archivo habla TDS 7.4 con cada cliente: PRELOGIN sin cifrado, LOGIN7, lotes SQL, RPC sp_executesql
// con parámetros, peticiones de transacción, atención y reinicio de conexiones del pool; los resultados
// de SQLite vuelven como tokens TDS (COLMETADATA, ROW, DONE, ERROR, ENVCHANGE).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Numerics;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServer
{
    // Error con número de SQL Server; llega al cliente como token ERROR.
    public class ErrorSql : Exception
    {
        public int Numero;
        public ErrorSql(int numero, string mensaje) : base(mensaje) { Numero = numero; }
    }

    // Lo que deja una sentencia: filas, una cuenta de filas, un cambio de base o de transacción.
    public class Resultado
    {
        public string[] Nombres, Declarados;
        public List<object[]> Filas;
        public long Cuenta = -1;
        public string NuevaBase, BaseAnterior;
        public int Transaccion; // 8 inicio, 9 confirmación, 10 reversión
    }

    public class Sesion
    {
        static readonly byte[] Intercalacion = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS
        static readonly DateTime Base1900 = new DateTime(1900, 1, 1);
        static readonly Regex FormatoFecha = new Regex(@"^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$");
        readonly TcpClient cliente;
        readonly NetworkStream red;
        MemoryStream salida;
        int tamPaquete = 4096;
        long transaccion, contador;
        string baseLogin;
        Motor motor;

        public Sesion(TcpClient c) { cliente = c; red = c.GetStream(); }

        public void Atender()
        {
            try
            {
                while (true)
                {
                    byte[] m = LeerMensaje(out int tipo, out int estado);
                    salida = new MemoryStream();
                    if ((estado & 0x18) != 0 && motor != null) Reiniciar((estado & 0x10) == 0);
                    switch (tipo)
                    {
                        case 0x12: // VERSION, ENCRYPTION = ENCRYPT_NOT_SUP, INSTOPT, MARS
                            Bytes(0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 0xFF, 16, 0, 7, 0xD0, 0, 0, 2, 0, 0);
                            break;
                        case 0x10: if (!Login(m)) { Enviar(); return; } break;
                        case 1: Responder(Encoding.Unicode.GetString(m, U32(m, 0), m.Length - U32(m, 0)), null, false); break;
                        case 3: Rpc(m); break;
                        case 14: Tm(m); break;
                        case 6: Done(0xFD, 0x20, 0, 0); break; // atención: la respuesta anterior ya salió completa
                        default: Error(new ErrorSql(50000, "Paquete TDS no soportado: " + tipo)); Done(0xFD, 2, 0, 0); break;
                    }
                    Enviar();
                }
            }
            catch (IOException) { }
            catch (Exception ex) { Console.Error.WriteLine("SqlServer stand-in: " + ex); }
            finally { motor?.Dispose(); cliente.Close(); }
        }

        byte[] LeerMensaje(out int tipo, out int estado)
        {
            var ms = new MemoryStream();
            var h = new byte[8];
            tipo = estado = -1;
            do
            {
                red.ReadExactly(h);
                if (tipo < 0) { tipo = h[0]; estado = h[1]; }
                var d = new byte[((h[2] << 8) | h[3]) - 8];
                red.ReadExactly(d);
                ms.Write(d);
            } while ((h[1] & 1) == 0);
            return ms.ToArray();
        }

        // Parte la respuesta en paquetes del tamaño acordado; el último lleva EOM.
        void Enviar()
        {
            byte[] d = salida.ToArray();
            for (int i = 0, id = 1; i < d.Length; i += tamPaquete - 8)
            {
                int n = Math.Min(tamPaquete - 8, d.Length - i);
                var p = new byte[n + 8];
                p[0] = 4; p[1] = (byte)(i + n >= d.Length ? 1 : 0); p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8); p[6] = (byte)id++;
                Array.Copy(d, i, p, 8, n);
                red.Write(p);
            }
        }

        static int U16(byte[] m, int p) => BitConverter.ToUInt16(m, p);
        static int U32(byte[] m, int p) => BitConverter.ToInt32(m, p);
        void Bytes(params byte[] b) => salida.Write(b);
        void U8(long v) => salida.WriteByte((byte)v);
        void U16(long v) { U8(v); U8(v >> 8); }
        void U32(long v) { U16(v); U16(v >> 16); }
        void U64(long v) { U32(v); U32(v >> 32); }
        void Texto(string s) => salida.Write(Encoding.Unicode.GetBytes(s));
        void BTexto(string s) { s = s.Length > 255 ? s.Substring(0, 255) : s; U8(s.Length); Texto(s); }

        bool Login(byte[] m)
        {
            string Cadena(int pos, bool clave = false)
            {
                byte[] b = m.AsSpan(U16(m, pos), U16(m, pos + 2) * 2).ToArray();
                if (clave) for (int i = 0; i < b.Length; i++) { int x = b[i] ^ 0xA5; b[i] = (byte)((x << 4) | (x >> 4)); }
                return Encoding.Unicode.GetString(b);
            }
            string usuario = Cadena(40), db = Cadena(68);
            string fallo = "Login failed for user '" + usuario + "'.";
            // Only the single configured login is accepted, with the name compared ignoring case
            // and the password compared exactly. SQL Server instead checks its own set of logins,
            // and an integrated-authentication login fails here.
            if (!usuario.Equals(Program.Config.Usuario, StringComparison.OrdinalIgnoreCase) || Cadena(44, true) != Program.Config.Password)
            {
                Error(new ErrorSql(18456, fallo), 14);
                Done(0xFD, 2, 0, 0);
                return false;
            }
            motor = new Motor();
            try { motor.Usar(db == "" ? "master" : db); }
            catch (ErrorSql)
            {
                Error(new ErrorSql(4060, "Cannot open database \"" + db + "\" requested by the login. The login failed."), 11);
                Error(new ErrorSql(18456, fallo), 14);
                Done(0xFD, 2, 0, 0);
                return false;
            }
            baseLogin = motor.Base;
            EnvCambio(1, motor.Base, "master");
            EnvBytes(7, Intercalacion, new byte[0]);
            string prog = "Microsoft SQL Server";
            U8(0xAD); U16(10 + prog.Length * 2); U8(1);
            Bytes(0x74, 0, 0, 4);
            BTexto(prog);
            Bytes(16, 0, 7, 0xD0);
            tamPaquete = Math.Clamp(U32(m, 8), 512, 32767);
            EnvCambio(4, tamPaquete.ToString(), "4096");
            Done(0xFD, 0, 0, 0);
            return true;
        }

        // Conexión reutilizada del pool: revierte la transacción abierta y vuelve a la base del login.
        void Reiniciar(bool conTransaccion)
        {
            if (conTransaccion && motor.EnTransaccion) { motor.Deshacer(); transaccion = 0; }
            try { motor.Usar(baseLogin); } catch (ErrorSql) { }
            EnvBytes(18, new byte[0], new byte[0]);
        }

        // RPC: sólo sp_executesql (@stmt, @params y los valores).
        void Rpc(byte[] m)
        {
            int p = U32(m, 0), largo = U16(m, p);
            string proc = largo == 0xFFFF ? (U16(m, p + 2) == 10 ? "sp_executesql" : "#" + U16(m, p + 2)) : Encoding.Unicode.GetString(m, p + 2, largo * 2);
            p += (largo == 0xFFFF ? 4 : 2 + largo * 2) + 2;
            var valores = new List<KeyValuePair<string, object>>();
            while (p < m.Length)
            {
                string nombre = Encoding.Unicode.GetString(m, p + 1, m[p] * 2);
                p += m[p] * 2 + 2;
                valores.Add(new KeyValuePair<string, object>(nombre, LeerValor(m, ref p)));
            }
            // Any procedure other than sp_executesql, including sp_prepare, sp_execute and user
            // procedures, gets error 2812 in this stub, whereas SQL Server runs them.
            if (!proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) || valores.Count == 0)
            {
                Error(new ErrorSql(2812, "Could not find stored procedure '" + proc + "'."));
                Done(0xFE, 2, 0, 0);
                return;
            }
            // The second value, the @params declaration, is skipped. Parameters are therefore
            // neither checked against it nor converted to the declared types as SQL Server does,
            // and each keeps the type it arrived with.
            Responder(valores[0].Value as string ?? "", valores.Skip(2).ToDictionary(x => x.Key, x => x.Value), true);
        }

        // Administrador de transacciones: 5 inicio, 7 confirmación, 8 reversión (cada una puede iniciar otra), 9 punto de guardado.
        void Tm(byte[] m)
        {
            int p = U32(m, 0), tipo = U16(m, p);
            try
            {
                if (tipo == 5) { motor.Iniciar(); EnvInicio(); }
                else if (tipo == 7 || tipo == 8)
                {
                    if (tipo == 7) motor.Confirmar(); else motor.Deshacer();
                    EnvFin(tipo + 2);
                    p += 3 + m[p + 2] * 2;
                    if (p < m.Length && m[p] != 0) { motor.Iniciar(); EnvInicio(); }
                }
                else if (tipo != 9) throw new ErrorSql(50000, "Petición de transacción no soportada: " + tipo);
                Done(0xFD, 0, 0, 0);
            }
            catch (Exception ex) { Error(ex); Done(0xFD, 2, 0, 0); }
        }

        void EnvInicio() { transaccion = ++contador; EnvBytes(8, BitConverter.GetBytes(transaccion), new byte[0]); }
        void EnvFin(int tipo) { EnvBytes(tipo, new byte[0], BitConverter.GetBytes(transaccion)); transaccion = 0; }

        // Ejecuta el texto y escribe sus resultados; en RPC cada sentencia cierra con DONEINPROC y el final con DONEPROC.
        void Responder(string sql, Dictionary<string, object> pars, bool rpc)
        {
            var lista = new List<Resultado>();
            Exception error = null;
            try { motor.Ejecutar(sql, pars, lista); }
            catch (Exception ex) { error = ex; }
            for (int i = 0; i < lista.Count; i++)
            {
                var r = lista[i];
                int mas = rpc || i < lista.Count - 1 || error != null ? 1 : 0;
                if (r.NuevaBase != null) EnvCambio(1, r.NuevaBase, r.BaseAnterior);
                if (r.Transaccion == 8) EnvInicio();
                else if (r.Transaccion != 0) EnvFin(r.Transaccion);
                if (r.Filas != null) { Filas(r); Done(rpc ? 0xFF : 0xFD, mas | 0x10, 0xC1, r.Filas.Count); }
                else Done(rpc ? 0xFF : 0xFD, mas | (r.Cuenta >= 0 ? 0x10 : 0), 0xC3, Math.Max(r.Cuenta, 0));
            }
            if (error != null) Error(error);
            if (rpc) { U8(0x79); U32(error != null ? 1 : 0); Done(0xFE, error != null ? 2 : 0, 0, 0); }
            else if (error != null || lista.Count == 0) Done(0xFD, error != null ? 2 : 0, 0, 0);
        }

        void Done(int token, int estado, int comando, long cuenta) { U8(token); U16(estado); U16(comando); U64(cuenta); }

        void EnvCambio(int tipo, string nuevo, string viejo)
        {
            U8(0xE3); U16(3 + 2 * (nuevo.Length + viejo.Length)); U8(tipo);
            BTexto(nuevo); BTexto(viejo);
        }

        void EnvBytes(int tipo, byte[] nuevo, byte[] viejo)
        {
            U8(0xE3); U16(3 + nuevo.Length + viejo.Length); U8(tipo);
            U8(nuevo.Length); Bytes(nuevo); U8(viejo.Length); Bytes(viejo);
        }

        void Error(Exception ex, int clase = 16)
        {
            int numero = ex is ErrorSql e ? e.Numero : 50000;
            string msg = ex.Message;
            if (ex is SqliteException)
            {
                msg = Regex.Replace(msg, @"^SQLite Error \d+: '(.*)'\.?$", "$1", RegexOptions.Singleline);
                // Only these message patterns map to SQL Server numbers (208, 207, 2627, 515,
                // 102). Any other SQLite failure, and any exception that is not an ErrorSql,
                // reports 50000, so the number can differ from the one SQL Server raises for the
                // same statement.
                numero = msg.StartsWith("no such table") ? 208 : msg.StartsWith("no such column") ? 207
                    : msg.Contains("UNIQUE") ? 2627 : msg.Contains("NOT NULL") ? 515 : msg.Contains("syntax error") ? 102 : 50000;
            }
            U8(0xAA); U16(28 + msg.Length * 2);
            U32(numero); U8(1); U8(clase);
            U16(msg.Length); Texto(msg);
            // The server name is fixed and the line number is always 1, while SQL Server reports
            // the batch line where the error occurred.
            BTexto("SQLSTUB"); U8(0); U32(1);
        }

        static bool Fecha(object v, bool declarada, out DateTime d)
        {
            d = default;
            return v is string s && (declarada || FormatoFecha.IsMatch(s))
                && DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out d);
        }

        // Tipo de una columna según todas sus filas y el tipo declarado en SQLite:
        // 'i' INTN 4, 'l' INTN 8, 'f' FLTN 8, 'd' DATETIMN 8, 's' NVARCHAR(MAX).
        static char Tipo(Resultado r, int c)
        {
            // The type comes from the returned values, so the same column can arrive as INTN 4 in
            // one result and INTN 8 or NVARCHAR in another. Decimal, money and bit columns reach
            // the client as float or integers, unlike SQL Server, which describes a column by its
            // declared type.
            string dec = (r.Declarados[c] ?? "").ToLowerInvariant();
            bool fecha = dec.Contains("date"), hay = false, enteros = true, numeros = true, fechas = true, largo = false;
            foreach (object v in r.Filas.Select(f => f[c]).Where(v => v != null && !(v is DBNull)))
            {
                hay = true;
                if (v is long l) { largo |= l < int.MinValue || l > int.MaxValue; fechas = false; }
                else if (v is double) enteros = fechas = false;
                else { enteros = numeros = false; fechas &= Fecha(v, fecha, out _); }
            }
            if (!hay)
                return fecha ? 'd' : dec.Contains("bigint") ? 'l' : dec.Contains("int") ? 'i' : Regex.IsMatch(dec, "numeric|decimal|float|real|money") ? 'f' : 's';
            return numeros ? (enteros ? (largo ? 'l' : 'i') : 'f') : fechas ? 'd' : 's';
        }

        void Filas(Resultado r)
        {
            int n = r.Nombres.Length;
            var tipos = new char[n];
            U8(0x81); U16(n);
            for (int c = 0; c < n; c++)
            {
                tipos[c] = Tipo(r, c);
                U32(0); U16(1); // tipo de usuario, acepta NULL
                if (tipos[c] == 's') { U8(0xE7); U16(0xFFFF); Bytes(Intercalacion); }
                else Bytes(tipos[c] == 'f' ? (byte)0x6D : tipos[c] == 'd' ? (byte)0x6F : (byte)0x26, tipos[c] == 'i' ? (byte)4 : (byte)8);
                BTexto(r.Nombres[c] ?? "");
            }
            foreach (object[] f in r.Filas)
            {
                U8(0xD1);
                for (int c = 0; c < n; c++)
                {
                    object v = f[c];
                    bool nulo = v == null || v is DBNull;
                    // Blob values go out as Base64 text in an NVARCHAR column, whereas SQL Server
                    // returns binary data as varbinary.
                    string s = nulo ? null : v is byte[] b ? Convert.ToBase64String(b) : Convert.ToString(v, CultureInfo.InvariantCulture);
                    switch (tipos[c])
                    {
                        case 's': // PLP: largo total, un trozo y el terminador
                            U64(nulo ? -1 : s.Length * 2);
                            if (nulo) break;
                            if (s.Length > 0) { U32(s.Length * 2); Texto(s); }
                            U32(0);
                            break;
                        default:
                            U8(nulo ? 0 : tipos[c] == 'i' ? 4 : 8);
                            if (nulo) break;
                            if (tipos[c] == 'i') U32(Convert.ToInt32(v));
                            else if (tipos[c] == 'l') U64(Convert.ToInt64(v));
                            else if (tipos[c] == 'f') U64(BitConverter.DoubleToInt64Bits(Convert.ToDouble(v)));
                            else
                            {
                                Fecha(v, true, out DateTime d);
                                long tics = (long)Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3);
                                U32((d.Date - Base1900).Days + (tics >= 25920000 ? 1 : 0));
                                U32(tics >= 25920000 ? 0 : tics);
                            }
                            break;
                    }
                }
            }
        }

        // Parámetro de RPC: TYPE_INFO y valor (texto, enteros, bit, float, decimal/numeric, datetime, NULL).
        static object LeerValor(byte[] m, ref int p)
        {
            int t = m[p++];
            if (t == 0xE7 || t == 0xEF || t == 0xA7 || t == 0xAF)
            {
                int max = U16(m, p), n;
                var ms = new MemoryStream();
                p += 7; // longitud máxima e intercalación
                if (max == 0xFFFF)
                {
                    if (BitConverter.ToInt64(m, p) == -1) { p += 8; return DBNull.Value; }
                    for (p += 8; (n = U32(m, p)) != 0; p += 4 + n) ms.Write(m, p + 4, n);
                    p += 4;
                }
                else
                {
                    n = U16(m, p);
                    p += 2;
                    if (n == 0xFFFF) return DBNull.Value;
                    ms.Write(m, p, n);
                    p += n;
                }
                return (t == 0xE7 || t == 0xEF ? Encoding.Unicode : Encoding.Latin1).GetString(ms.ToArray());
            }
            int escala = 0;
            p++; // longitud máxima
            if (t == 0x6A || t == 0x6C) escala = m[(p += 2) - 1];
            int len = m[p++], q = p;
            p += len;
            if (len == 0) return DBNull.Value;
            switch (t)
            {
                case 0x26: case 0x68: return len == 1 ? m[q] : len == 2 ? BitConverter.ToInt16(m, q) : len == 4 ? U32(m, q) : BitConverter.ToInt64(m, q);
                case 0x6D: return len == 4 ? BitConverter.ToSingle(m, q) : BitConverter.ToDouble(m, q);
                case 0x6A: case 0x6C:
                    decimal d = (decimal)new BigInteger(m.AsSpan(q + 1, len - 1), isUnsigned: true);
                    for (int i = 0; i < escala; i++) d /= 10;
                    return m[q] == 1 ? d : -d;
                case 0x6F:
                    return len == 4 ? Base1900.AddDays(U16(m, q)).AddMinutes(U16(m, q + 2))
                        : Base1900.AddDays(U32(m, q)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, q + 4) / 0.3));
            }
            throw new ErrorSql(50000, "Tipo de parámetro no soportado: 0x" + t.ToString("X2"));
        }
    }
}
