using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Xunit;

namespace CS_Base.Tests
{
    /// <summary>
    /// Drives modal windows: while a blocking call runs, a timer takes the steps in turn. A step
    /// that returns false is tried again on the next tick. After ten seconds every open window is
    /// closed, so that a stuck call ends and the test fails on the steps left.
    /// </summary>
    internal sealed class UiScript
    {
        private readonly Func<bool>[] mSteps;
        private int mNext;
        private DateTime mDeadline;

        private UiScript(Func<bool>[] steps)
        {
            mSteps = steps;
        }

        public static void Run(Action blocking, params Func<bool>[] steps)
        {
            UiScript script = new UiScript(steps);
            script.mDeadline = DateTime.Now.AddSeconds(10);
            Timer timer = new Timer { Interval = 50 };
            timer.Tick += script.Tick;
            timer.Start();
            try
            {
                blocking();
            }
            finally
            {
                timer.Stop();
            }
            Assert.Equal(steps.Length, script.mNext);
        }

        private void Tick(object sender, EventArgs e)
        {
            if (DateTime.Now > mDeadline)
            {
                foreach (Form form in Application.OpenForms.Cast<Form>().ToList())
                    form.Dispose();
                return;
            }
            if (mNext >= mSteps.Length)
                return;
            // A step may open a modal window and so run the next steps before it returns.
            int step = mNext++;
            if (!mSteps[step]())
                mNext = step;
        }

        public static T Open<T>() where T : Form
        {
            return Application.OpenForms.OfType<T>().LastOrDefault();
        }

        public static Form OpenNamed(string typeName)
        {
            return Application.OpenForms.Cast<Form>().LastOrDefault(f => f.GetType().Name == typeName);
        }

        public static IEnumerable<Control> All(Control parent)
        {
            foreach (Control child in parent.Controls)
            {
                yield return child;
                foreach (Control inner in All(child))
                    yield return inner;
            }
        }

        public static T Find<T>(Control parent, string name) where T : Control
        {
            return All(parent).OfType<T>().First(c => c.Name == name);
        }

        /// <summary>
        /// Notes the open message box's text, which Mono's message box keeps in a field of its own,
        /// and closes it; false while there is none.
        /// </summary>
        public static bool CloseMessage(List<string> seen)
        {
            Form box = OpenNamed("MessageBoxForm");
            if (box == null)
                return false;
            seen.Add((string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box));
            box.Close();
            return true;
        }

        /// <summary>Types a file name into the open save dialog and presses its Save button.</summary>
        public static bool SaveAs(string path)
        {
            Form dialog = OpenNamed("DialogForm");
            if (dialog == null)
                return false;
            All(dialog).OfType<ComboBox>().First(c => c.DropDownStyle == ComboBoxStyle.DropDown && c.GetType() == typeof(ComboBox)).Text = path;
            All(dialog).OfType<Button>().First(b => b.Text.Replace("&", "") == "Save").PerformClick();
            return true;
        }
    }
}
