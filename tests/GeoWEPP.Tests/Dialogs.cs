using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace GeoWEPP.Tests
{
    /// <summary>
    /// Answers the message boxes the code under test raises in this process: a Windows Forms timer
    /// ticks inside their modal loops and clicks the button each answer names (default "OK").
    /// </summary>
    public class Dialogs : IDisposable
    {
        readonly Queue<string> answers;
        readonly HashSet<Form> handled = new HashSet<Form>();
        readonly Timer clock = new Timer { Interval = 100 };
        public readonly List<string> Seen = new List<string>();

        public Dialogs(params string[] answers)
        {
            this.answers = new Queue<string>(answers);
            clock.Tick += Tick;
            clock.Start();
        }

        void Tick(object sender, EventArgs e)
        {
            foreach (Form f in System.Windows.Forms.Application.OpenForms.Cast<Form>().ToList())
            {
                FieldInfo text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
                if (text == null || handled.Contains(f) || !f.Visible) continue;
                handled.Add(f);
                Seen.Add(f.Text + "|" + text.GetValue(f));
                string answer = answers.Count > 0 ? answers.Dequeue() : "OK";
                f.Controls.OfType<Button>().First(b => b.Text.Replace("&", "") == answer).PerformClick();
            }
        }

        public void Dispose()
        {
            clock.Stop();
            clock.Dispose();
        }
    }
}
