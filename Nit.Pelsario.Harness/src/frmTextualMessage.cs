/*
 * Dialog that collects a message's text: OK copies the text box into the owning HarnessForm's
 * TextualMessage and closes, while Cancel closes without writing anything.
 */
using System;
using System.Windows.Forms;

namespace Nit.Pelsario.Harness
{
    /// <summary>
    /// Asks the user the text of a textual message; OK gives it to the owner form.
    /// </summary>
    public class frmTextualMessage : Form
    {
        private TextBox txtMessage;
        private Button btnOk;
        private Button btnCancel;

        public frmTextualMessage()
        {
            InitializeComponent();
        }

        private void InitializeComponent()
        {
            this.txtMessage = new TextBox();
            this.btnOk = new Button();
            this.btnCancel = new Button();
            this.SuspendLayout();
            // 
            // txtMessage
            // 
            this.txtMessage.Location = new System.Drawing.Point(12, 12);
            this.txtMessage.Multiline = true;
            this.txtMessage.Name = "txtMessage";
            this.txtMessage.Size = new System.Drawing.Size(360, 100);
            this.txtMessage.TabIndex = 0;
            // 
            // btnOk
            // 
            this.btnOk.DialogResult = DialogResult.OK;
            this.btnOk.Location = new System.Drawing.Point(216, 124);
            this.btnOk.Name = "btnOk";
            this.btnOk.Size = new System.Drawing.Size(75, 23);
            this.btnOk.TabIndex = 1;
            this.btnOk.Text = "OK";
            this.btnOk.Click += new EventHandler(this.btnOk_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(297, 124);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 2;
            this.btnCancel.Text = "Cancel";
            // 
            // frmTextualMessage
            // 
            this.AcceptButton = this.btnOk;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(384, 159);
            this.Controls.Add(this.txtMessage);
            this.Controls.Add(this.btnOk);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmTextualMessage";
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Textual message";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            // Without a HarnessForm owner the text is dropped, though the dialog still closes with
            // OK.
            HarnessForm owner = this.Owner as HarnessForm;
            if (owner != null)
                owner.TextualMessage = txtMessage.Text;
        }
    }
}
