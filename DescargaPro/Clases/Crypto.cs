using System;
using System.Text;

namespace DescargaPro.Clases
{
    public class Crypto
    {
        private string sLlave;

        public Crypto(string Llave)
        {
            sLlave = Llave;
        }

        // Cifra o descifra el texto con la llave: aplicado dos veces regresa el texto original.
        // Solo cambia los caracteres visibles (del '!' al '~') y los deja dentro del mismo rango.
        public string Encrypt(string Texto)
        {
            if (String.IsNullOrEmpty(Texto) || String.IsNullOrEmpty(sLlave)) { return Texto; }

            StringBuilder sb = new StringBuilder(Texto.Length);

            for (int i = 0; i < Texto.Length; i++)
            {
                char c = Texto[i];

                if (c >= '!' && c <= '~')
                {
                    int k = sLlave[i % sLlave.Length] + i;
                    c = (char)('!' + (((k - (c - '!')) % 94) + 94) % 94);
                }

                sb.Append(c);
            }

            return sb.ToString();
        }
    }
}
