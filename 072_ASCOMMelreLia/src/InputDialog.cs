using System.Drawing;
using System.Windows.Forms;

namespace ASCOM.MelreLia
{
    /// <summary>
    /// A small modal box asking for one line of text, as the setup dialog's custom ID button uses it.
    /// </summary>
    public static class InputDialog
    {
        /// <summary>
        /// Shows the box with value filled in. On OK, value holds the text entered.
        /// </summary>
        public static DialogResult InputBox(string title, string promptText, ref string value)
        {
            using (Form form = new Form())
            {
                Label label = new Label() { Text = promptText, Location = new Point(9, 12), Size = new Size(372, 36) };
                TextBox textBox = new TextBox() { Text = value, Location = new Point(12, 52), Size = new Size(372, 20) };
                Button buttonOk = new Button() { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(228, 84), Size = new Size(75, 25) };
                Button buttonCancel = new Button() { Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new Point(309, 84), Size = new Size(75, 25) };

                form.Text = title;
                form.ClientSize = new Size(396, 120);
                form.Controls.AddRange(new Control[] { label, textBox, buttonOk, buttonCancel });
                form.FormBorderStyle = FormBorderStyle.FixedDialog;
                form.StartPosition = FormStartPosition.CenterScreen;
                form.MinimizeBox = false;
                form.MaximizeBox = false;
                form.AcceptButton = buttonOk;
                form.CancelButton = buttonCancel;

                DialogResult dialogResult = form.ShowDialog();
                value = textBox.Text;
                return dialogResult;
            }
        }
    }
}
