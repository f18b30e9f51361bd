// Stand-in de SQL Server: reemplazo sencillo de SQL Server para las pruebas y corridas de este proyecto.
// Este archivo parte los lotes de T-SQL en sentencias y traduce cada una al dialecto de SQLite
// (IDENTITY, TOP, ISNULL, DATEDIFF, Base..Tabla, sys.*, UPDATE … FROM, TRUNCATE, tipos de texto sin mayúsculas).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServer
{
    public static class Traductor
    {
        const RegexOptions Op = RegexOptions.IgnoreCase | RegexOptions.Singleline;
        static readonly string[] Inicios = { "CREATE", "INSERT", "DELETE", "UPDATE", "TRUNCATE", "USE", "BULK", "DROP", "ALTER", "SET", "SELECT", "BEGIN", "COMMIT", "ROLLBACK" };

        // Recorre el texto saltando cadenas, identificadores entre corchetes y comentarios.
        static int Salto(string s, int i)
        {
            char c = s[i];
            if (c == '\'' || c == '[' || c == '"')
            {
                char cierre = c == '[' ? ']' : c;
                for (i++; i < s.Length; i++)
                    if (s[i] == cierre) { if (i + 1 < s.Length && s[i + 1] == cierre) i++; else return i + 1; }
                return s.Length;
            }
            if (c == '-' && i + 1 < s.Length && s[i + 1] == '-') { int f = s.IndexOf('\n', i); return f < 0 ? s.Length : f; }
            if (c == '/' && i + 1 < s.Length && s[i + 1] == '*') { int f = s.IndexOf("*/", i + 2); return f < 0 ? s.Length : f + 2; }
            return -1;
        }

        // Parte un lote en sentencias: en ';' y antes de la palabra que empieza otra sentencia.
        public static List<string> Dividir(string lote)
        {
            var lista = new List<string>();
            int inicio = 0, nivel = 0;
            string primera = null, anterior = null;
            for (int i = 0; i < lote.Length;)
            {
                int salto = Salto(lote, i);
                if (salto >= 0) { i = salto; continue; }
                char c = lote[i];
                if (c == '(') nivel++;
                else if (c == ')') nivel--;
                else if (c == ';' && nivel == 0) { lista.Add(lote.Substring(inicio, i - inicio)); inicio = i + 1; primera = anterior = null; }
                else if (char.IsLetter(c) && (i == 0 || !(char.IsLetterOrDigit(lote[i - 1]) || lote[i - 1] == '_' || lote[i - 1] == '@' || lote[i - 1] == '.')))
                {
                    int f = i;
                    while (f < lote.Length && (char.IsLetterOrDigit(lote[f]) || lote[f] == '_')) f++;
                    string w = lote.Substring(i, f - i).ToUpperInvariant();
                    // Statements are split on the listed leading keywords with these exceptions,
                    // not by parsing T-SQL. A statement that starts with another word, such as
                    // DECLARE or IF, stays joined to the previous one, where SQL Server would
                    // treat it as its own statement.
                    if (nivel == 0 && primera != null && Inicios.Contains(w) && !(
                        (w == "DELETE" || w == "UPDATE") && anterior == "ON" ||
                        w == "INSERT" && anterior == "BULK" ||
                        w == "SET" && primera == "UPDATE" ||
                        w == "SELECT" && (primera == "INSERT" || primera == "CREATE" || primera == "WITH" || anterior == "UNION" || anterior == "ALL" || anterior == "EXCEPT" || anterior == "INTERSECT")))
                    {
                        lista.Add(lote.Substring(inicio, i - inicio));
                        inicio = i;
                        primera = null;
                    }
                    if (nivel == 0) { primera ??= w; anterior = w; }
                    i = f;
                    continue;
                }
                i++;
            }
            lista.Add(lote.Substring(inicio));
            return lista.Select(SinComentarioInicial).Where(x => x.Trim() != "").ToList();
        }

        // Quita espacios y comentarios al inicio de una sentencia, para que se reconozca su primera palabra.
        static string SinComentarioInicial(string s)
        {
            int i = 0;
            while (i < s.Length && (char.IsWhiteSpace(s[i]) || (s[i] == '-' || s[i] == '/') && Salto(s, i) >= 0)) i = char.IsWhiteSpace(s[i]) ? i + 1 : Salto(s, i);
            return s.Substring(i);
        }

        public static string PrimeraPalabra(string s) => Regex.Match(s, @"^\s*(\w*)").Groups[1].Value.ToUpperInvariant();

        public static string SinCorchetes(string n)
        {
            n = n.Trim();
            return n.StartsWith("[") && n.EndsWith("]") ? n.Substring(1, n.Length - 2).Replace("]]", "]") : n;
        }

        public static bool MencionaSys(string s) => Regex.IsMatch(Enmascarar(s, new List<string>()), @"\bsys\s*\.\s*(databases|objects|columns|types)\b", Op);

        // Cambia cada cadena '...' por una marca, para que las reglas toquen sólo el código.
        static string Enmascarar(string s, List<string> cadenas)
        {
            var sb = new StringBuilder();
            for (int i = 0; i < s.Length;)
            {
                int salto = s[i] == '\'' ? Salto(s, i) : -1;
                if (salto < 0) { sb.Append(s[i++]); continue; }
                sb.Append('\u0001').Append(cadenas.Count).Append('\u0002');
                cadenas.Add(s.Substring(i, salto - i));
                i = salto;
            }
            return sb.ToString();
        }

        // Traduce una sentencia; esquema(base) da el nombre con que SQLite ve otra base (adjuntándola).
        public static string Traducir(string s, Func<string, string> esquema)
        {
            var cadenas = new List<string>();
            string t = Enmascarar(s, cadenas);
            t = Regex.Replace(t, @"(?<!\w)N(?=\u0001)", "");
            t = Regex.Replace(t, @"\bsys\s*\.\s*(databases|objects|columns|types)\b", "temp.sys_$1", Op);
            t = Regex.Replace(t, @"(\[[^\]]+\]|(?<![\w.])[A-Za-z_]\w*)\s*\.\s*(?:\[dbo\]|dbo)?\s*\.(?=\s*[\[A-Za-z_])",
                m => esquema(SinCorchetes(m.Groups[1].Value)) + ".", Op);
            t = Regex.Replace(t, @"(?<![\w\].])(?:\[dbo\]|dbo)\s*\.", "", Op);
            t = Regex.Replace(t, @"\bISNULL\s*\(", "IFNULL(", Op);
            t = Regex.Replace(t, @"\bDATEDIFF\s*\(\s*(\w+)\s*,", "DATEDIFF('$1',", Op);
            t = Regex.Replace(t, @"\b(NON)?CLUSTERED\b|\bON\s+\[?PRIMARY\]?(?!\s*KEY)", "", Op);
            t = OrdenCalificado(t);
            var top = Regex.Match(t, @"^\s*SELECT\s+(DISTINCT\s+)?TOP\s*\(?\s*(\d+)\s*\)?", Op);
            // Only a TOP at the very start of the statement becomes LIMIT. TOP inside a subquery
            // or in UPDATE or DELETE is passed on unchanged, where SQL Server accepts it.
            if (top.Success) t = "SELECT " + top.Groups[1].Value + t.Substring(top.Length) + "\nLIMIT " + top.Groups[2].Value;
            t = Regex.Replace(t, @"^\s*TRUNCATE\s+TABLE\b", "DELETE FROM", Op);
            var upd = Regex.Match(t, @"^\s*UPDATE\s+(\[[^\]]+\]|\w+)\s+SET\b", Op);
            if (upd.Success)
                foreach (Match f in Regex.Matches(t, @"\bFROM\s+(\[[^\]]+\]|\w+)\s*(?=\bWHERE\b|$)", Op))
                    if (SinCorchetes(f.Groups[1].Value).Equals(SinCorchetes(upd.Groups[1].Value), StringComparison.OrdinalIgnoreCase)
                        && t.Take(f.Index).Count(ch => ch == '(') == t.Take(f.Index).Count(ch => ch == ')'))
                    { t = t.Remove(f.Index, f.Length); break; }
            if (Regex.IsMatch(t, @"^\s*CREATE\s+TABLE\b", Op)) t = CrearTabla(t);
            return Regex.Replace(t, "\u0001(\\d+)\u0002", m => cadenas[int.Parse(m.Groups[1].Value)]);
        }

        // ORDER BY con un nombre sin tabla que en la lista del SELECT va calificado (Tabla.Campo, sin alias):
        // SQL Server lo toma de la lista; SQLite lo ve ambiguo si el campo está en dos tablas, así que se califica igual.
        static string OrdenCalificado(string t)
        {
            var orden = Regex.Match(t, @"\bORDER\s+BY\b(?!.*\bORDER\s+BY\b)([^()]*)$", Op);
            var lista = Regex.Match(t, @"^\s*SELECT\b(.*?)\bFROM\b", Op);
            if (!orden.Success || !lista.Success) return t;
            string terminos = Regex.Replace(orden.Groups[1].Value, @"(?<![\w.\]])(\w+)(?=\s*(,|\bASC\b|\bDESC\b|\bLIMIT\b|$))", m =>
            {
                if (Regex.IsMatch(m.Value, @"^(ASC|DESC)$", Op)) return m.Value;
                var c = Regex.Match(lista.Groups[1].Value, @"(\w+)\s*\.\s*" + m.Value + @"\s*(,|$)", Op);
                return c.Success ? c.Groups[1].Value + "." + m.Value : m.Value;
            }, Op);
            return t.Substring(0, orden.Groups[1].Index) + terminos;
        }

        // CREATE TABLE: IDENTITY a INTEGER PRIMARY KEY AUTOINCREMENT (con el tipo declarado en un comentario),
        // sin la restricción PRIMARY KEY de esa columna, sin coma final, texto con COLLATE NOCASE.
        static string CrearTabla(string t)
        {
            int a = t.IndexOf('(');
            if (a < 0) return t;
            var partes = new List<string>();
            int nivel = 0, desde = a + 1, z = -1;
            for (int i = a + 1; i < t.Length && z < 0; i++)
            {
                int salto = Salto(t, i);
                if (salto >= 0) { i = salto - 1; continue; }
                if (t[i] == '(') nivel++;
                else if (t[i] == ')' && nivel-- == 0) z = i;
                if (nivel == 0 && t[i] == ',' || z == i) { partes.Add(t.Substring(desde, i - desde)); desde = i + 1; }
            }
            if (z < 0) return t;
            string identidad = null;
            var columnas = new List<string>();
            foreach (string p in partes.Where(x => x.Trim() != ""))
            {
                var col = Regex.Match(p, @"^\s*(\[[^\]]+\]|\w+)\s+(\[?[A-Za-z]\w*\]?)\s*(\(\s*[\w\s,]*\))?(.*)$", Op);
                if (Regex.IsMatch(p, @"^\s*(CONSTRAINT|PRIMARY|UNIQUE|FOREIGN|CHECK)\b", Op) || !col.Success) { columnas.Add(p); continue; }
                string nombre = col.Groups[1].Value, tipo = SinCorchetes(col.Groups[2].Value), resto = col.Groups[4].Value;
                if (Regex.IsMatch(resto, @"\bIDENTITY\b", Op))
                {
                    identidad = SinCorchetes(nombre);
                    // The IDENTITY seed and increment are dropped, so numbering follows SQLite
                    // AUTOINCREMENT (from 1, step 1), whereas SQL Server uses the given seed and
                    // increment.
                    resto = Regex.Replace(resto, @"\bIDENTITY\s*(\([^)]*\))?|\bPRIMARY\s+KEY\b", "", Op);
                    columnas.Add(" " + nombre + " INTEGER /*" + tipo.ToLowerInvariant() + "*/ PRIMARY KEY AUTOINCREMENT" + resto);
                    continue;
                }
                string tam = Regex.IsMatch(col.Groups[3].Value, @"max", Op) ? "" : col.Groups[3].Value;
                // NOCASE folds only ASCII letters, so comparisons of accented text stay
                // case-sensitive, unlike the CI_AS collation this stub reports.
                string texto = Regex.IsMatch(tipo, "char|text", Op) ? " COLLATE NOCASE" : "";
                columnas.Add(" " + nombre + " " + tipo + tam + texto + " " + resto);
            }
            if (identidad != null)
                for (int i = columnas.Count - 1; i >= 0; i--)
                {
                    var pk = Regex.Match(columnas[i], @"^\s*(CONSTRAINT\s+\S+\s+)?PRIMARY\s+KEY\s*\(([^)]*)\)", Op);
                    if (!pk.Success) continue;
                    if (SinCorchetes(Regex.Replace(pk.Groups[2].Value, @"\s+(ASC|DESC)\s*$", "", Op)).Equals(identidad, StringComparison.OrdinalIgnoreCase)) columnas.RemoveAt(i);
                    else columnas[i] = Regex.Replace(columnas[i], @"PRIMARY\s+KEY", "UNIQUE", Op);
                }
            return t.Substring(0, a + 1) + string.Join(",", columnas) + ")" + t.Substring(z + 1);
        }
    }
}
