namespace EsattoAscomDriver
{
    /// <summary>
    /// The Esatto focuser whose setup dialog SetupDialogForm is: its driver is not in the project, so this
    /// holds only what the form edits, the port and the logging flag, and the SetupDialog that opens it.
    /// </summary>
    public class FocuserB
    {
        // The form looks the port up in its list, which takes no null: no port chosen yet is "".
        internal static string comPort = "";
        internal static bool logEnabled;

        public void SetupDialog()
        {
            using (SetupDialogForm F = new SetupDialogForm())
            {
                F.ShowDialog();
            }
        }
    }
}
