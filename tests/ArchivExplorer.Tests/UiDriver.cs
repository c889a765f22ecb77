using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using Telmevio.Docuware.Controls;

namespace ArchivExplorer.Tests
{
    /// <summary>Drives modal windows as a user would: answers message boxes and hands other windows to a handler.</summary>
    public static class UiDriver
    {
        private static int _shown;

        /// <summary>How many message boxes have been answered so far.</summary>
        public static int MessagesShown => _shown;

        /// <summary>
        /// Runs the action; every message box with a choice that it shows, on any thread, is
        /// answered in turn with the given answers (then OK), other boxes with OK, every other new window is handed once to onForm on its own
        /// thread. Returns the message texts.
        /// </summary>
        public static List<string> Drive(Action action, Action<Form> onForm = null, params DialogResult[] answers)
        {
            var texts = new List<string>();
            Exception failure = null;
            int asked = 0;
            var seen = new HashSet<Form>(Application.OpenForms.Cast<Form>());
            TimerCallback look = state =>
            {
                List<Form> forms;
                try
                {
                    forms = Application.OpenForms.Cast<Form>().Where(f => f.Visible && f.IsHandleCreated).ToList();
                }
                catch (InvalidOperationException)
                {
                    return;
                }
                foreach (var form in forms)
                {
                    lock (seen)
                        if (!seen.Add(form))
                            continue;
                    form.BeginInvoke(new Action(() =>
                    {
                        try
                        {
                            if (form.GetType().Name == "MessageBoxForm")
                            {
                                Interlocked.Increment(ref _shown);
                                texts.Add((string)form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form));
                                // Only a box with a choice takes the next answer; one with OK alone is confirmed.
                                bool choice = (MessageBoxButtons)form.GetType().GetField("msgbox_buttons", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form) != MessageBoxButtons.OK;
                                form.DialogResult = choice && asked < answers.Length ? answers[asked++] : DialogResult.OK;
                            }
                            else
                                onForm?.Invoke(form);
                        }
                        catch (Exception ex)
                        {
                            failure = failure ?? ex;
                            form.Close();
                        }
                    }));
                }
            };
            using (new System.Threading.Timer(look, null, 100, 100))
                action();
            if (failure != null)
                throw new Exception("in a window: " + failure.Message, failure);
            return texts;
        }

        public static T Find<T>(this Control parent, string name) where T : Control
        {
            return (T)parent.Controls.Find(name, true).Single();
        }

        public static IEnumerable<Control> AllControls(Control parent)
        {
            return parent.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(AllControls(c)));
        }

        /// <summary>The field dialog's control for the field.</summary>
        public static FieldControl Field(this Form dialog, string name)
        {
            return dialog.Find<SplitContainerControl>("fieldsContainerControl").Panel2.Controls.OfType<FieldControl>().Single(f => f.FieldName == name);
        }

        public static void Press(this Control parent, string name)
        {
            parent.Find<Button>(name).PerformClick();
        }
    }
}
