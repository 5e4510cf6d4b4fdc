/*
 * Copies each change made in its own text box straight into the target text box, so the target
 * updates as the user types and there is no OK or cancel step.
 */
using System;
using System.Windows.Forms;

namespace _022121_00_R10_00
{
    /// <summary>Edits the display message of the text box handed to EditInit.</summary>
    public class EditMess : Form
    {
        private TextBox Target;
        private readonly TextBox TB_Edit = new TextBox { Left = 10, Top = 10, Width = 200 };

        public EditMess()
        {
            Text = "Display message";
            ClientSize = new System.Drawing.Size(220, 40);
            Controls.Add(TB_Edit);
            TB_Edit.TextChanged += TB_Edit_TextChanged;
        }

        public void EditInit(TextBox Message)
        {
            // Target is cleared while the box is loaded, because setting Text raises TextChanged
            // and would otherwise write into the previous target.
            Target = null;
            TB_Edit.MaxLength = Message.MaxLength;
            TB_Edit.Text = Message.Text;
            Target = Message;
        }

        private void TB_Edit_TextChanged(object sender, EventArgs e)
        {
            if (Target != null)
                Target.Text = TB_Edit.Text;
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            // Kept for the next edit: closing only hides it.
            if (e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;
                Hide();
            }
            // Closes for any other reason, such as the application exiting, are not cancelled.
            base.OnFormClosing(e);
        }
    }
}
