using System;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

// The modal windows that a driver opens on the test's thread, as the tests of 030, 034 and 086 work them.
static class Modal
{
    // Runs act once on the first shown form that fits, from the message loop of the modal window opened next.
    public static void WhenShown(Func<Form, bool> fits, Action<Form> act)
    {
        EventHandler idle = null;
        idle = (s, e) =>
        {
            Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && fits(f));
            if (form == null) return;
            Application.Idle -= idle;
            act(form);
        };
        Application.Idle += idle;
    }

    // The text of the message box that act opens; the box is closed.
    public static string MessageOf(Action act)
    {
        string text = null;
        WhenShown(f => f.GetType().Name == "MessageBoxForm", f =>
        {
            text = (string)f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f);
            f.Close();
        });
        act();
        return text;
    }

    public static T Find<T>(Form form, string name) where T : Control => (T)form.Controls.Find(name, true)[0];
}
