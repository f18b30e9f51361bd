// Stand-in de SQL Server: reemplazo sencillo de SQL Server para las pruebas y corridas de este proyecto.
// Este archivo ejecuta las sentencias en SQLite: un archivo <Datos>/<base>.db por base de SQL Server,
// USE, CREATE DATABASE, transacciones, BULK INSERT, las vistas sys.* y las funciones GETDATE,
// DATEDIFF y GET_DESCRIPCION_AMPLIADA.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServer
{
    public class Motor : IDisposable
    {
        const RegexOptions Op = RegexOptions.IgnoreCase | RegexOptions.Singleline;
        SqliteConnection cn;
        readonly HashSet<string> adjuntas = new HashSet<string>();
        bool iniciada;
        public string Base;
        public bool EnTransaccion;

        public static string Archivo(string nombre)
        {
            foreach (string f in Directory.GetFiles(Program.Config.Datos, "*.db"))
                if (Path.GetFileNameWithoutExtension(f).Equals(nombre, StringComparison.OrdinalIgnoreCase)) return f;
            return null;
        }

        static string Cadena(string ruta) =>
            new SqliteConnectionStringBuilder { DataSource = ruta, Pooling = false, DefaultTimeout = 30 }.ToString();

        public static void CrearBase(string nombre)
        {
            if (nombre == "" || nombre.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
                throw new ErrorSql(50000, "Nombre de base de datos no válido: " + nombre);
            if (Archivo(nombre) != null)
                throw new ErrorSql(1801, "Database '" + nombre + "' already exists. Choose a different database name.");
            using var c = new SqliteConnection(Cadena(Path.Combine(Program.Config.Datos, nombre + ".db")));
            c.Open();
            using var cmd = c.CreateCommand();
            cmd.CommandText = "PRAGMA user_version = 1";
            cmd.ExecuteNonQuery();
        }

        SqliteCommand Comando(string sql, params object[] valores)
        {
            var cmd = cn.CreateCommand();
            cmd.CommandText = sql;
            for (int i = 0; i < valores.Length; i++) cmd.Parameters.AddWithValue("@a" + i, Valor(valores[i]));
            return cmd;
        }

        // Valor de .NET a valor de SQLite: fechas como texto 'yyyy-MM-dd HH:mm:ss.fff', decimales como entero o real.
        static object Valor(object v) => v switch
        {
            null => DBNull.Value,
            DateTime d => d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture),
            decimal m => m == Math.Truncate(m) && Math.Abs(m) < long.MaxValue ? (object)(long)m : (double)m,
            _ => v
        };

        void Correr(string sql, params object[] valores) { using var cmd = Comando(sql, valores); cmd.ExecuteNonQuery(); }

        // Abre la base como "main" de una conexión nueva de SQLite.
        public void Usar(string nombre)
        {
            string ruta = Archivo(nombre)
                ?? throw new ErrorSql(911, "Database '" + nombre + "' does not exist. Make sure that the name is entered correctly.");
            string real = Path.GetFileNameWithoutExtension(ruta);
            if (cn != null && real == Base) return;
            if (iniciada) throw new ErrorSql(50000, "USE de otra base dentro de una transacción abierta no está soportado.");
            cn?.Dispose();
            cn = new SqliteConnection(Cadena(ruta));
            cn.Open();
            adjuntas.Clear();
            Base = real;
            Correr("PRAGMA synchronous = OFF");
            cn.CreateFunction("getdate", () => DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
            cn.CreateFunction<string, object, object, object>("datediff", DiferenciaFechas);
            cn.CreateFunction<object, object, object, object>("get_descripcion_ampliada", DescripcionAmpliada);
            cn.CreateFunction<string, string, string, string>("sys_tipo", TipoDeclarado, true);
        }

        // Nombre con que SQLite ve otra base (Base..Tabla): la adjunta la primera vez.
        string Esquema(string nombre)
        {
            if (nombre.Equals(Base, StringComparison.OrdinalIgnoreCase)) return "main";
            string ruta = Archivo(nombre)
                ?? throw new ErrorSql(911, "Database '" + nombre + "' does not exist. Make sure that the name is entered correctly.");
            string alias = Path.GetFileNameWithoutExtension(ruta).ToLowerInvariant();
            if (!adjuntas.Contains(alias))
            {
                Correr("ATTACH DATABASE @a0 AS \"" + alias.Replace("\"", "\"\"") + "\"", ruta);
                adjuntas.Add(alias);
            }
            return "\"" + alias.Replace("\"", "\"\"") + "\"";
        }

        // La transacción de SQLite empieza con la primera sentencia, para que un USE previo sea posible;
        // toma de una vez la escritura de todas las bases, así dos transacciones se esperan sin bloquearse.
        public void Iniciar() { EnTransaccion = true; }

        void Asegurar()
        {
            if (!EnTransaccion || iniciada) return;
            foreach (string f in Directory.GetFiles(Program.Config.Datos, "*.db"))
                try { Esquema(Path.GetFileNameWithoutExtension(f)); } catch (SqliteException) { }
            Correr("BEGIN IMMEDIATE");
            iniciada = true;
        }

        public void Confirmar()
        {
            if (iniciada) Correr("COMMIT");
            EnTransaccion = iniciada = false;
        }

        public void Deshacer()
        {
            try { if (iniciada) Correr("ROLLBACK"); }
            catch (SqliteException) { }
            EnTransaccion = iniciada = false;
        }

        public void Ejecutar(string lote, Dictionary<string, object> pars, List<Resultado> salida)
        {
            foreach (string s in Traductor.Dividir(lote)) salida.Add(Sentencia(s, pars));
        }

        Resultado Sentencia(string s, Dictionary<string, object> pars)
        {
            string w = Traductor.PrimeraPalabra(s);
            string resto = s.Trim().Substring(w.Length).Trim().TrimEnd(';').Trim();
            switch (w)
            {
                case "USE":
                    string anterior = Base;
                    Usar(Traductor.SinCorchetes(resto));
                    return new Resultado { NuevaBase = Base, BaseAnterior = anterior };
                case "SET":
                    return new Resultado();
                case "BEGIN" when Regex.IsMatch(resto, @"^TRAN(SACTION)?\b", Op):
                    Iniciar();
                    return new Resultado { Transaccion = 8 };
                case "COMMIT":
                    Confirmar();
                    return new Resultado { Transaccion = 9 };
                case "ROLLBACK":
                    Deshacer();
                    return new Resultado { Transaccion = 10 };
                case "BULK":
                    return Masivo(s);
                case "CREATE" when Regex.IsMatch(resto, @"^DATABASE\b", Op):
                    CrearBase(Traductor.SinCorchetes(resto.Substring(8)));
                    return new Resultado();
            }
            string t = Traductor.Traducir(s, Esquema);
            Asegurar();
            if (Traductor.MencionaSys(s)) LlenarSys();
            using var cmd = Comando(t);
            if (pars != null)
                foreach (var p in pars) cmd.Parameters.AddWithValue(p.Key, Valor(p.Value));
            using var rd = cmd.ExecuteReader();
            var r = new Resultado();
            if (rd.FieldCount > 0)
            {
                int n = rd.FieldCount;
                r.Nombres = Enumerable.Range(0, n).Select(rd.GetName).ToArray();
                r.Declarados = new string[n];
                r.Filas = new List<object[]>();
                while (rd.Read())
                {
                    if (r.Filas.Count == 0) Declarados(rd, r);
                    var f = new object[n];
                    rd.GetValues(f);
                    r.Filas.Add(f);
                }
                if (r.Filas.Count == 0) Declarados(rd, r);
            }
            else if (w == "INSERT" || w == "UPDATE" || w == "DELETE") r.Cuenta = rd.RecordsAffected;
            return r;
        }

        static void Declarados(SqliteDataReader rd, Resultado r)
        {
            for (int i = 0; i < r.Declarados.Length; i++)
                try { r.Declarados[i] = rd.GetDataTypeName(i); } catch (Exception) { r.Declarados[i] = ""; }
        }

        // BULK INSERT: lee el archivo del disco de este servidor e inserta cada fila por posición.
        Resultado Masivo(string s)
        {
            var m = Regex.Match(s, @"^\s*BULK\s+INSERT\s+(.+?)\s+FROM\s+'((?:[^']|'')*)'\s*(?:WITH\s*\((.*)\))?\s*;?\s*$", Op);
            if (!m.Success) throw new ErrorSql(102, "Incorrect syntax near 'BULK'.");
            string tabla = Traductor.Traducir(m.Groups[1].Value, Esquema);
            string ruta = m.Groups[2].Value.Replace("''", "'");
            var sep = Regex.Match(m.Groups[3].Value, @"FIELDTERMINATOR\s*=\s*'((?:[^']|'')*)'", Op);
            var fila = Regex.Match(m.Groups[3].Value, @"FIRSTROW\s*=\s*(\d+)", Op);
            string separador = sep.Success ? sep.Groups[1].Value.Replace("''", "'").Replace("\\t", "\t") : "\t";
            int primera = fila.Success ? int.Parse(fila.Groups[1].Value) : 1;
            if (!File.Exists(ruta)) ruta = ruta.Replace('\\', '/');
            if (!File.Exists(ruta))
                throw new ErrorSql(4860, "Cannot bulk load. The file \"" + m.Groups[2].Value + "\" does not exist or you don't have file access rights.");
            byte[] b = File.ReadAllBytes(ruta);
            string texto;
            try { texto = new UTF8Encoding(false, true).GetString(b); }
            catch (DecoderFallbackException) { texto = Encoding.Latin1.GetString(b); }
            string[] lineas = texto.TrimStart('\uFEFF').Split('\n');

            Asegurar();
            int n;
            using (var c = Comando("SELECT * FROM " + tabla + " LIMIT 0"))
            using (var rd = c.ExecuteReader()) n = rd.FieldCount;
            bool propia = !iniciada;
            if (propia) Correr("BEGIN");
            try
            {
                using var ins = Comando("INSERT INTO " + tabla + " VALUES (" + string.Join(",", Enumerable.Range(0, n).Select(i => "@c" + i)) + ")");
                for (int i = 0; i < n; i++) ins.Parameters.Add(new SqliteParameter("@c" + i, DBNull.Value));
                long cuenta = 0;
                for (int i = Math.Max(primera - 1, 0); i < lineas.Length; i++)
                {
                    string linea = lineas[i].TrimEnd('\r');
                    if (linea == "") continue;
                    string[] campos = linea.Split(separador);
                    for (int c = 0; c < n; c++) ins.Parameters[c].Value = c < campos.Length && campos[c] != "" ? campos[c] : DBNull.Value;
                    cuenta += ins.ExecuteNonQuery();
                }
                if (propia) Correr("COMMIT");
                return new Resultado { Cuenta = cuenta };
            }
            catch
            {
                if (propia) Correr("ROLLBACK");
                throw;
            }
        }

        // Llena las tablas temporales sys_* con las bases de la carpeta y el esquema de la base actual;
        // el tipo de una columna sirve también de identificador del tipo (para el join con sys.types).
        void LlenarSys()
        {
            Correr(@"DROP TABLE IF EXISTS temp.sys_databases; DROP TABLE IF EXISTS temp.sys_objects;
                DROP TABLE IF EXISTS temp.sys_columns; DROP TABLE IF EXISTS temp.sys_types;
                CREATE TEMP TABLE sys_databases (name TEXT COLLATE NOCASE, database_id INTEGER);
                CREATE TEMP TABLE sys_objects (name TEXT COLLATE NOCASE, object_id INTEGER, type TEXT COLLATE NOCASE, sql TEXT);
                INSERT INTO temp.sys_objects SELECT name, rowid, CASE type WHEN 'table' THEN 'U' ELSE 'V' END, sql
                    FROM main.sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite%';
                CREATE TEMP TABLE sys_columns (object_id INTEGER, name TEXT COLLATE NOCASE, column_id INTEGER,
                    system_type_id TEXT, user_type_id TEXT, is_nullable INTEGER);
                INSERT INTO temp.sys_columns SELECT object_id, name, cid + 1, tipo, tipo, 1 - ""notnull"" FROM
                    (SELECT o.object_id, c.name, c.cid, c.""notnull"", sys_tipo(o.sql, c.name, c.type) AS tipo
                     FROM temp.sys_objects o, pragma_table_info(o.name, 'main') c);
                CREATE TEMP TABLE sys_types (name TEXT COLLATE NOCASE, system_type_id TEXT, user_type_id TEXT);
                INSERT INTO temp.sys_types SELECT DISTINCT system_type_id, system_type_id, system_type_id FROM temp.sys_columns;");
            int id = 0;
            foreach (string f in Directory.GetFiles(Program.Config.Datos, "*.db").OrderBy(x => x))
                Correr("INSERT INTO temp.sys_databases VALUES (@a0, @a1)", Path.GetFileNameWithoutExtension(f), ++id);
        }

        // Tipo declarado en SQL Server: el nombre base del tipo, o el que guarda el comentario de una columna IDENTITY.
        static string TipoDeclarado(string sql, string columna, string tipo)
        {
            var marca = Regex.Match(sql ?? "", @"(?<!\w)" + Regex.Escape(columna) + @"\]?\s+INTEGER\s*/\*(\w+)\*/", Op);
            return marca.Success ? marca.Groups[1].Value : Regex.Match(tipo ?? "", @"^\s*\[?(\w*)").Groups[1].Value.ToLowerInvariant();
        }

        static bool Fecha(object v, out DateTime d)
        {
            d = default;
            return v is string s && DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out d);
        }

        // DATEDIFF de SQL Server: cuenta los límites de la parte indicada que hay entre las dos fechas.
        static object DiferenciaFechas(string parte, object a, object b)
        {
            if (!Fecha(a, out DateTime x) || !Fecha(b, out DateTime y)) return null;
            switch (parte.ToLowerInvariant())
            {
                case "year": case "yy": case "yyyy": return (long)(y.Year - x.Year);
                case "month": case "mm": case "m": return (long)((y.Year - x.Year) * 12 + y.Month - x.Month);
                case "hour": case "hh": return y.Ticks / TimeSpan.TicksPerHour - x.Ticks / TimeSpan.TicksPerHour;
                case "minute": case "mi": case "n": return y.Ticks / TimeSpan.TicksPerMinute - x.Ticks / TimeSpan.TicksPerMinute;
                case "second": case "ss": case "s": return y.Ticks / TimeSpan.TicksPerSecond - x.Ticks / TimeSpan.TicksPerSecond;
                default: return (long)(y.Date - x.Date).Days;
            }
        }

        // Función de la base del ERP: descripción ampliada de una clave, desde su tabla Descripcion_Ampliada.
        object DescripcionAmpliada(object tabla, object clave, object idioma)
        {
            try
            {
                using var cmd = Comando("SELECT Da_Descripcion FROM main.Descripcion_Ampliada WHERE Da_Tabla = @a0 AND Da_Clave = @a1 AND Da_Idioma = @a2",
                    tabla, clave, idioma);
                object v = cmd.ExecuteScalar();
                return v is DBNull ? null : v;
            }
            catch (SqliteException) { return null; }
        }

        public void Dispose()
        {
            Deshacer();
            cn?.Dispose();
        }
    }
}
