/*
 * Sends one command over the dialog's current connection under a static lock shared by both
 * helpers, and reads the reply as a boolean or an integer.
 */
using System;

namespace ASCOM.OnStep
{
  public partial class SetupDialogForm : System.Windows.Forms.Form
  {
    static readonly object lockObject = new object();

    /// <summary>
    /// Only the replies "0" and "1" are accepted; any other reply, empty included, throws
    /// InvalidValueException.
    /// </summary>
    public bool CommandBool(string command, bool raw=true) {
      lock (lockObject) {
        string ret = SharedResources.SendMessage(currentComPort, command, raw, SharedResources.responding.FixedBool, false);
        if (ret=="0") return false; else
        if (ret=="1") return true; else
          throw new ASCOM.InvalidValueException("CommandBool");
      }
    }

    int CommandInt(string command, bool raw=true) {
      lock (lockObject) {
        return Convert.ToInt32(SharedResources.SendMessage(currentComPort, command, raw, SharedResources.responding.FixedBool, false));
      }
    }
  }
}
