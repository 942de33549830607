using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace Hygrolink.Tests
{
    // Answers the next modal dialogs the way a user would: for each, types the file name, if
    // given, into its file name field, then clicks the named button.
    internal static class DialogDriver
    {
        public static void Answer(params string[] steps)
        {
            Queue<string> answers = new Queue<string>(steps);
            Form answered = null;
            Timer timer = new Timer { Interval = 200 };
            timer.Tick += (sender, e) =>
            {
                Form dialog = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal);
                if (dialog == null || dialog == answered) return;
                answered = dialog;
                string[] step = answers.Dequeue().Split('|');
                if (answers.Count == 0) timer.Dispose();
                if (step.Length > 1) Find<ComboBox>(dialog).First(c => c.DropDownStyle == ComboBoxStyle.DropDown).Text = step[1];
                Find<Button>(dialog).First(b => b.Text == step[0]).PerformClick();
            };
            timer.Start();
        }

        private static IEnumerable<T> Find<T>(Control parent) where T : Control
        {
            foreach (Control child in parent.Controls)
            {
                if (child is T) yield return (T)child;
                foreach (T inner in Find<T>(child)) yield return inner;
            }
        }
    }
}
