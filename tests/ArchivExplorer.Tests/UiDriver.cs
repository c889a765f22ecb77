using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace ArchivExplorer.Tests
{
    /// <summary>Drives modal windows as a user would: answers message boxes and hands other windows to a handler.</summary>
    public static class UiDriver
    {
        /// <summary>
        /// Runs the action; every message box it shows, on any thread, is answered in turn with the
        /// given answers (then OK), every other new window is handed once to onForm on its own
        /// thread. Returns the message texts.
        /// </summary>
        public static List<string> Drive(Action action, Action<Form> onForm = null, params DialogResult[] answers)
        {
            var texts = new List<string>();
            Exception failure = null;
            var seen = new HashSet<Form>(Application.OpenForms.Cast<Form>());
            System.Threading.TimerCallback look = state =>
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
                                texts.Add((string)form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form));
                                form.DialogResult = answers.Length >= texts.Count ? answers[texts.Count - 1] : DialogResult.OK;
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

        public static void Press(this Control parent, string name)
        {
            parent.Find<Button>(name).PerformClick();
        }
    }
}
