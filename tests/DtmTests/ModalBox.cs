/*
 * Catches a modal box by polling. A WinForms timer, started before the action runs, ticks inside
 * the box's own message loop. On a tick it takes the first visible open form, records that form's
 * text and caption, and closes it so the action can return. If no box is ever found, the result
 * stays null.
 */
using System;
using System.Linq;
using System.Windows.Forms;

namespace DtmTests
{
    /// <summary>Runs an action that shows a modal box and returns the text and caption of the box it showed.</summary>
    public static class ModalBox
    {
        public static Tuple<string, string> CatchMessageBox(Action a_show)
        {
            Tuple<string, string> seen = null;
            var timer = new Timer { Interval = 200 };
            timer.Tick += (s, e) =>
            {
                var box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible);
                if (box == null) return;
                var text = string.Join("|", Controls(box).Select(c => c.Text).Where(t => t != "" && t != "OK"));
                // Where the form type has a non-public msgbox_text field, that field's value
                // replaces the joined control texts.
                var field = box.GetType().GetField("msgbox_text", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
                if (field != null) text = (string)field.GetValue(box);
                seen = Tuple.Create(text, box.Text);
                timer.Stop();
                box.Close();
            };
            timer.Start();
            a_show();
            timer.Stop();
            return seen;
        }

        private static System.Collections.Generic.IEnumerable<Control> Controls(Control a_parent)
        {
            foreach (Control c in a_parent.Controls)
            {
                yield return c;
                foreach (var d in Controls(c)) yield return d;
            }
        }
    }
}
