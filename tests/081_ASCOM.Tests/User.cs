using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

// Answers the windows that the driver opens on the test's thread: each message box is answered Yes and its text
// kept; each window of type T, once shown, gets what the test does with it, and is then closed.
sealed class User : IDisposable
{
    public readonly List<string> Messages = new List<string>();
    readonly List<EventHandler> handlers = new List<EventHandler>();
    readonly HashSet<Form> seen = new HashSet<Form>();
    Exception failure;

    public User()
    {
        Add((s, e) =>
        {
            foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm" && f.Visible && seen.Add(f)).ToList())
            {
                Messages.Add((string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box));
                box.DialogResult = DialogResult.Yes;
            }
        });
    }

    public void On<T>(Action<T> act) where T : Form
    {
        Add((s, e) =>
        {
            T form = Application.OpenForms.OfType<T>().FirstOrDefault(f => f.Visible && !seen.Contains(f));
            if (form == null) return;
            seen.Add(form);
            try { act(form); }
            catch (Exception ex) { failure = failure ?? ex; }
            finally { if (!form.IsDisposed && form.Visible) form.Close(); }
        });
    }

    void Add(EventHandler handler)
    {
        handlers.Add(handler);
        Application.Idle += handler;
    }

    public void Dispose()
    {
        foreach (EventHandler handler in handlers) Application.Idle -= handler;
        if (failure != null) throw new Exception("in the window: " + failure.Message, failure);
    }

    public static T Find<T>(Form form, string name) where T : Control => (T)form.Controls.Find(name, true)[0];
}
