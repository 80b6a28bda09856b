/*
 * Shows a small modal prompt with one text box and two buttons, and checks the entered text as a
 * folder name before handing it back. Callers use only the static Show, which builds the private
 * form, fills in the caption, text and button label, and repeats the dialog while the name is
 * rejected and the user chooses to retry.
 */
using System.ComponentModel;
using System.Drawing;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace GalveVio.CommunicationCenter.UI
{
    public class InputBox : Form
    {
        /// <summary>
        /// Allowed characters are letters, digits, underscore, hyphen, dot, at sign, parentheses
        /// and square brackets.
        /// </summary>
        private const string Regex_Validation = @"[a-zA-Z0-9_\-\.\@\(\)\]\[]+";

        private IContainer components = null;
        protected Button _btnAction;
        private Button _btnCancel;
        private TextBox _textBox;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            _btnAction = new Button();
            _btnCancel = new Button();
            _textBox = new TextBox();
            SuspendLayout();
            _btnAction.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            _btnAction.Location = new Point(336, 38);
            _btnAction.Name = "_btnAction";
            _btnAction.Size = new Size(73, 21);
            _btnAction.TabIndex = 1;
            _btnAction.Text = "Create";
            _btnAction.UseVisualStyleBackColor = true;
            _btnAction.Click += _btnAction_Click;
            _btnCancel.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            _btnCancel.DialogResult = DialogResult.Cancel;
            _btnCancel.Location = new Point(415, 38);
            _btnCancel.Name = "_btnCancel";
            _btnCancel.Size = new Size(73, 21);
            _btnCancel.TabIndex = 2;
            _btnCancel.Text = "Cancel";
            _btnCancel.UseVisualStyleBackColor = true;
            _textBox.Location = new Point(3, 12);
            _textBox.Name = "_textBox";
            _textBox.Size = new Size(485, 20);
            _textBox.TabIndex = 0;
            AcceptButton = _btnAction;
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(490, 65);
            ControlBox = false;
            Controls.Add(_textBox);
            Controls.Add(_btnAction);
            Controls.Add(_btnCancel);
            Name = "InputBox";
            ShowIcon = false;
            Text = "InputBox";
            Load += InputBox_Load;
            ResumeLayout(false);
            PerformLayout();
        }

        private InputBox()
        {
            InitializeComponent();
        }

        public static DialogResult Show(string caption, string text, string actionBtnText, out string folderName)
        {
            var f = new InputBox();
            f.Text = caption;
            f._textBox.Text = text;
            f._btnAction.Text = actionBtnText;
            bool isChecked;
            DialogResult res;

            do
            {
                res = f.ShowDialog();
                isChecked = false;
                // Cancel skips the check. A rejected name raises an OK/Cancel error box whose
                // answer becomes the result, so OK loops back to the prompt and Cancel ends it.
                if (!IsValidFolderName(f._textBox.Text) && res != DialogResult.Cancel)
                {
                    isChecked = true;
                    var errorMsg = "A folder name contains invalid characters.";
                    res = MessageBox.Show(errorMsg, "Invalid folder name", MessageBoxButtons.OKCancel, MessageBoxIcon.Error);
                }
            } while (isChecked && res == DialogResult.OK);

            // The text is returned even when the result is Cancel.
            folderName = f._textBox.Text;
            f.Dispose();
            return res;
        }

        public static bool IsValidFolderName(string folderName)
        {
            var rg = new Regex(Regex_Validation);
            // This is a whole-string test: the first run of allowed characters must span the text,
            // so "a b" fails with a first match of length 1, and an empty string already fails
            // IsMatch.
            return rg.IsMatch(folderName) && rg.Matches(folderName)[0].Length == folderName.Length;
        }

        private void _btnAction_Click(object sender, System.EventArgs e)
        {
            Close();
            DialogResult = DialogResult.OK;
        }

        private void InputBox_Load(object sender, System.EventArgs e)
        {
            _textBox.Focus();
        }
    }
}
