using System.Windows.Forms;

namespace DescargaPro
{
    partial class frmPrincipal
    {
        /// <summary>
        /// Variable del diseñador necesaria.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Timer Tiempo;
        private System.Windows.Forms.ImageList ListaP;
        private System.Windows.Forms.PictureBox pbSELRERIO;
        private System.Windows.Forms.Label txtEstado;
        private System.Windows.Forms.Label txtBarra;
        private System.Windows.Forms.NotifyIcon niBandeja;
        private System.Windows.Forms.ContextMenuStrip cmBandeja;
        private System.Windows.Forms.ToolStripMenuItem restaurarTSMI;
        private System.Windows.Forms.ToolStripMenuItem salirTSMI;

        /// <summary>
        /// Limpiar los recursos que se estén usando.
        /// </summary>
        /// <param name="disposing">true si los recursos administrados se deben desechar; false en caso contrario.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Código generado por el Diseñador de Windows Forms

        /// <summary>
        /// Método necesario para admitir el Diseñador. No se puede modificar
        /// el contenido de este método con el editor de código.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmPrincipal));
            this.Tiempo = new System.Windows.Forms.Timer(this.components);
            this.ListaP = new System.Windows.Forms.ImageList(this.components);
            this.pbSELRERIO = new System.Windows.Forms.PictureBox();
            this.txtEstado = new System.Windows.Forms.Label();
            this.txtBarra = new System.Windows.Forms.Label();
            this.niBandeja = new System.Windows.Forms.NotifyIcon(this.components);
            this.cmBandeja = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.restaurarTSMI = new System.Windows.Forms.ToolStripMenuItem();
            this.salirTSMI = new System.Windows.Forms.ToolStripMenuItem();
            ((System.ComponentModel.ISupportInitialize)(this.pbSELRERIO)).BeginInit();
            this.cmBandeja.SuspendLayout();
            this.SuspendLayout();
            // 
            // Tiempo
            // 
            this.Tiempo.Interval = 1000;
            this.Tiempo.Tick += new System.EventHandler(this.Tiempo_Tick);
            // 
            // ListaP
            // 
            this.ListaP.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("ListaP.ImageStream")));
            this.ListaP.TransparentColor = System.Drawing.Color.Transparent;
            this.ListaP.Images.SetKeyName(0, "Img0.bmp");
            this.ListaP.Images.SetKeyName(1, "Img1.bmp");
            this.ListaP.Images.SetKeyName(2, "Img2.bmp");
            this.ListaP.Images.SetKeyName(3, "Img3.bmp");
            this.ListaP.Images.SetKeyName(4, "Img4.bmp");
            this.ListaP.Images.SetKeyName(5, "Img5.bmp");
            this.ListaP.Images.SetKeyName(6, "Img6.bmp");
            this.ListaP.Images.SetKeyName(7, "Img7.bmp");
            this.ListaP.Images.SetKeyName(8, "Img8.bmp");
            // 
            // pbSELRERIO
            // 
            this.pbSELRERIO.BackColor = System.Drawing.Color.White;
            this.pbSELRERIO.Image = global::DescargaPro.Properties.Resources.Icono0;
            this.pbSELRERIO.InitialImage = global::DescargaPro.Properties.Resources.Icono0;
            this.pbSELRERIO.Location = new System.Drawing.Point(12, 30);
            this.pbSELRERIO.Name = "pbSELRERIO";
            this.pbSELRERIO.Size = new System.Drawing.Size(201, 137);
            this.pbSELRERIO.TabIndex = 0;
            this.pbSELRERIO.TabStop = false;
            // 
            // txtEstado
            // 
            this.txtEstado.Font = new System.Drawing.Font("Franklin Gothic Medium", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtEstado.Location = new System.Drawing.Point(12, 9);
            this.txtEstado.Name = "txtEstado";
            this.txtEstado.Size = new System.Drawing.Size(418, 18);
            this.txtEstado.TabIndex = 1;
            this.txtEstado.Text = "Estado";
            // 
            // txtBarra
            // 
            this.txtBarra.Font = new System.Drawing.Font("Franklin Gothic Medium", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtBarra.Location = new System.Drawing.Point(219, 149);
            this.txtBarra.Name = "txtBarra";
            this.txtBarra.Size = new System.Drawing.Size(209, 18);
            this.txtBarra.TabIndex = 2;
            this.txtBarra.TextAlign = System.Drawing.ContentAlignment.TopRight;
            this.txtBarra.Visible = false;
            // 
            // niBandeja
            // 
            this.niBandeja.ContextMenuStrip = this.cmBandeja;
            this.niBandeja.Icon = ((System.Drawing.Icon)(resources.GetObject("niBandeja.Icon")));
            this.niBandeja.Text = "DescargaPro";
            this.niBandeja.Visible = true;
            this.niBandeja.MouseUp += new System.Windows.Forms.MouseEventHandler(this.niBandeja_MouseUp);
            this.niBandeja.MouseClick += new System.Windows.Forms.MouseEventHandler(this.niBandeja_MouseClick);
            this.niBandeja.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.niBandeja_MouseDoubleClick);
            // 
            // cmBandeja
            // 
            this.cmBandeja.BackColor = System.Drawing.Color.White;
            this.cmBandeja.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.restaurarTSMI,
            this.salirTSMI});
            this.cmBandeja.Name = "cmBandeja";
            this.cmBandeja.Size = new System.Drawing.Size(123, 48);
            // 
            // restaurarTSMI
            // 
            this.restaurarTSMI.Name = "restaurarTSMI";
            this.restaurarTSMI.Size = new System.Drawing.Size(122, 22);
            this.restaurarTSMI.Text = "Restaurar";
            this.restaurarTSMI.Click += new System.EventHandler(this.restaurarTSMI_Click);
            // 
            // salirTSMI
            // 
            this.salirTSMI.Name = "salirTSMI";
            this.salirTSMI.Size = new System.Drawing.Size(122, 22);
            this.salirTSMI.Text = "Salir";
            this.salirTSMI.Click += new System.EventHandler(this.salirTSMI_Click);
            // 
            // frmPrincipal
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(440, 175);
            this.Controls.Add(this.txtEstado);
            this.Controls.Add(this.pbSELRERIO);
            this.Controls.Add(this.txtBarra);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.Name = "frmPrincipal";
            this.Text = "DescargaPro";
            this.Load += new System.EventHandler(this.frmPrincipal_Load);
            this.Shown += new System.EventHandler(this.frmPrincipal_Shown);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmPrincipal_FormClosing);
            this.Resize += new System.EventHandler(this.frmPrincipal_Resize);
            ((System.ComponentModel.ISupportInitialize)(this.pbSELRERIO)).EndInit();
            this.cmBandeja.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion
    }
}
