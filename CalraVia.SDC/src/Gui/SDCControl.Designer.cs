namespace CalraVia.SDC.Gui
{
    partial class SDCControl
    {
        /// <summary>
        /// Variabile di progettazione necessaria.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        internal System.Windows.Forms.TableLayoutPanel sdcLayoutPanel;
        internal System.Windows.Forms.TableLayoutPanel controlArea;



        #region Codice generato da Progettazione componenti

        /// <summary> 
        /// Metodo necessario per il supporto della finestra di progettazione. Non modificare 
        /// il contenuto del metodo con l'editor di codice.
        /// </summary>
        private void InitializeComponent()
        {
            this.sdcLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.controlArea = new System.Windows.Forms.TableLayoutPanel();
            this.sdcLayoutPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // sdcLayoutPanel
            // 
            this.sdcLayoutPanel.BackColor = System.Drawing.Color.WhiteSmoke;
            this.sdcLayoutPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.sdcLayoutPanel.ColumnCount = 1;
            this.sdcLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.sdcLayoutPanel.Controls.Add(this.controlArea, 0, 0);
            this.sdcLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.sdcLayoutPanel.Location = new System.Drawing.Point(0, 0);
            this.sdcLayoutPanel.Name = "sdcLayoutPanel";
            this.sdcLayoutPanel.RowCount = 2;
            this.sdcLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.sdcLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.sdcLayoutPanel.Size = new System.Drawing.Size(275, 275);
            this.sdcLayoutPanel.TabIndex = 9;
            // 
            // controlArea
            // 
            this.controlArea.BackColor = System.Drawing.Color.WhiteSmoke;
            this.controlArea.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.controlArea.ColumnCount = 1;
            this.controlArea.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.controlArea.Dock = System.Windows.Forms.DockStyle.Fill;
            this.controlArea.Location = new System.Drawing.Point(0, 0);
            this.controlArea.Margin = new System.Windows.Forms.Padding(0);
            this.controlArea.Name = "controlArea";
            this.controlArea.Padding = new System.Windows.Forms.Padding(1);
            this.controlArea.RowCount = 1;
            this.controlArea.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.controlArea.Size = new System.Drawing.Size(275, 225);
            this.controlArea.TabIndex = 0;
            // 
            // SDCControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.WhiteSmoke;
            this.Controls.Add(this.sdcLayoutPanel);
            this.Margin = new System.Windows.Forms.Padding(0);
            this.MinimumSize = new System.Drawing.Size(275, 275);
            this.DoubleBuffered = true;
            this.Name = "SDCControl";
            this.Size = new System.Drawing.Size(275, 275);
            this.sdcLayoutPanel.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion
    }
}
