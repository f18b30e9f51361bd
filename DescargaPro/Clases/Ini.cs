using System;
using System.Collections.Generic;
using System.IO;

namespace DescargaPro.Clases
{
    public class Ini
    {
        private string sPath;

        public Ini(string INIPath)
        {
            sPath = INIPath;
        }

        // Lee el valor de una clave de la seccion indicada; si no existe regresa el valor por omision
        public string Leer_Ini(string Seccion, string Clave, string Omision)
        {
            try
            {
                if (!File.Exists(sPath)) { return Omision; }

                string sSeccion = "";
                foreach (string sLinea in File.ReadAllLines(sPath))
                {
                    string linea = sLinea.Trim();

                    if (linea.StartsWith("[") && linea.EndsWith("]"))
                    {
                        sSeccion = linea.Substring(1, linea.Length - 2).Trim();
                    }
                    else if (linea.IndexOf('=') > 0 && !linea.StartsWith(";") && String.Equals(sSeccion, Seccion, StringComparison.OrdinalIgnoreCase))
                    {
                        if (String.Equals(linea.Substring(0, linea.IndexOf('=')).Trim(), Clave, StringComparison.OrdinalIgnoreCase))
                        {
                            return linea.Substring(linea.IndexOf('=') + 1).Trim();
                        }
                    }
                }

                return Omision;
            }
            catch (Exception ex)
            {
                Global.sError = "Leer_Ini() - " + ex.Message;
                return Omision;
            }
        }

        // Escribe el valor de una clave en la seccion indicada, crea la seccion o la clave si no existen
        public bool Escribir_Ini(string Seccion, string Clave, string Valor)
        {
            try
            {
                List<string> Lineas = new List<string>();
                if (File.Exists(sPath)) { Lineas.AddRange(File.ReadAllLines(sPath)); }

                string sSeccion = "";
                int iFinSeccion = -1;

                for (int i = 0; i < Lineas.Count; i++)
                {
                    string linea = Lineas[i].Trim();

                    if (linea.StartsWith("[") && linea.EndsWith("]"))
                    {
                        sSeccion = linea.Substring(1, linea.Length - 2).Trim();
                    }
                    else if (String.Equals(sSeccion, Seccion, StringComparison.OrdinalIgnoreCase))
                    {
                        if (linea.IndexOf('=') > 0 && !linea.StartsWith(";") && String.Equals(linea.Substring(0, linea.IndexOf('=')).Trim(), Clave, StringComparison.OrdinalIgnoreCase))
                        {
                            Lineas[i] = Clave + "=" + Valor;
                            File.WriteAllLines(sPath, Lineas.ToArray());
                            return true;
                        }
                    }

                    if (String.Equals(sSeccion, Seccion, StringComparison.OrdinalIgnoreCase) && linea != "")
                    {
                        iFinSeccion = i + 1;
                    }
                }

                if (iFinSeccion < 0)
                {
                    Lineas.Add("[" + Seccion + "]");
                    iFinSeccion = Lineas.Count;
                }

                Lineas.Insert(iFinSeccion, Clave + "=" + Valor);
                File.WriteAllLines(sPath, Lineas.ToArray());
                return true;
            }
            catch (Exception ex)
            {
                Global.sError = "Escribir_Ini() - " + ex.Message;
                return false;
            }
        }
    }
}
