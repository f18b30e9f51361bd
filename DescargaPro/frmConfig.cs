using DescargaPro.Clases;
using System;
using System.Windows.Forms;

namespace DescargaPro
{
    public partial class frmConfig : Form
    {
        public frmConfig()
        {
            InitializeComponent();
        }

        // Muestra la configuracion actual
        public void Cargar()
        {
            txtServidor.Text = Global.CON_SERVER;
            txtUsuario.Text = Global.CON_USER_ID;
            txtPassword.Text = Global.CON_PASSWORD;
            txtBase.Text = Global.CON_DATABASE;
            txtFTP.Text = Global.FTP_SERVER;
            txtCarpeta.Text = Global.CARPETA_DESCARGA;
        }

        private void btnAceptar_Click(object sender, EventArgs e)
        {
            Ini INI = new Ini(Global.INI_PATH);
            Crypto CRY = new Crypto("CRYPTO_KEY_PLACEHOLDER");

            Global.CON_SERVER = txtServidor.Text.Trim();
            Global.CON_USER_ID = txtUsuario.Text.Trim();
            Global.CON_PASSWORD = txtPassword.Text;
            Global.CON_DATABASE = txtBase.Text.Trim();
            Global.FTP_SERVER = txtFTP.Text.Trim();
            Global.CARPETA_DESCARGA = txtCarpeta.Text.Trim();

            if (Global.FTP_SERVER.ToUpper().IndexOf("FTP") < 0)
            {
                Global.METODO = "HTML";
            }
            else
            {
                Global.METODO = "FTP";
            }

            // Se guarda el servidor en la clave de donde se leyo
            if (INI.Leer_Ini("CONEXION", "SERVERDB", "") != "")
            {
                INI.Escribir_Ini("CONEXION", "SERVERDB", Global.CON_SERVER);
            }
            else
            {
                INI.Escribir_Ini("CONEXION", "SERVER", Global.CON_SERVER);
            }

            INI.Escribir_Ini("CONEXION", "USER-ID", Global.CON_USER_ID);
            INI.Escribir_Ini("CONEXION", "PASSWORD", CRY.Encrypt(Global.CON_PASSWORD));
            INI.Escribir_Ini("DESCARGA-PRO", "DATABASE", Global.CON_DATABASE);
            INI.Escribir_Ini("DESCARGA-PRO", "FTP-SERVER", Global.FTP_SERVER);
            INI.Escribir_Ini("DESCARGA-PRO", "CARPETA-DESCARGA", Global.CARPETA_DESCARGA);

            Global.OK = true;
            Close();
        }

        private void btnCancelar_Click(object sender, EventArgs e)
        {
            Global.OK = false;
            Close();
        }
    }
}
