using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using NUnit.Framework;

[assembly: Apartment(ApartmentState.STA)]

namespace _022121_00_R10_00.Tests
{
    // Opens the program's window as Main does, and answers the dialogs it raises the way a person would.
    public abstract class Window
    {
        protected Form1 F;

        [SetUp]
        public void Open()
        {
            F = new Form1();
            F.Show();
            Application.DoEvents();
        }

        [TearDown]
        public void Close()
        {
            F.Close();
            F.Dispose();
        }

        // Runs act while a timer clicks the button named by answer in each dialog that opens,
        // after typing text (a file path or a password) into it.
        protected static void Answer(Action act, string answer, string text = null)
        {
            var timer = new System.Windows.Forms.Timer { Interval = 200 };
            timer.Tick += (s, e) =>
            {
                foreach (Form d in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
                {
                    var all = Controls(d).ToList();
                    if (text != null)
                        foreach (var box in all.Where(c => (c is TextBox && !((TextBox)c).ReadOnly) || (c is ComboBox && ((ComboBox)c).DropDownStyle == ComboBoxStyle.DropDown)))
                            box.Text = text;
                    var button = all.OfType<Button>().FirstOrDefault(b => b.Text.Replace("&", "") == answer && b.Visible);
                    if (button != null) button.PerformClick();
                }
            };
            timer.Start();
            try { act(); } finally { timer.Stop(); timer.Dispose(); }
        }

        // Opens the tabs that hold the control, as a person must before pressing it.
        protected static void Show(Control c)
        {
            for (var p = c; p != null; p = p.Parent)
                if (p is TabPage) ((TabControl)p.Parent).SelectedTab = (TabPage)p;
            Application.DoEvents();
        }

        static System.Collections.Generic.IEnumerable<Control> Controls(Control c) =>
            c.Controls.Cast<Control>().SelectMany(x => new[] { x }.Concat(Controls(x)));

        protected static string TempFile(string name)
        {
            string path = Path.Combine(Path.GetTempPath(), TestContext.CurrentContext.Test.Name + name);
            File.Delete(path);
            return path;
        }
    }
}
