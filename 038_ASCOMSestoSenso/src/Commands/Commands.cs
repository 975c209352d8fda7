/*
 * Lists the commands CommandFactory hands out; MaxPosition selects GetMaxCommand.
 */
namespace ASCOM.SestoSenso.Commands
{ 
    public enum Commands
    {
        Init,
        Halt,
        Move,
        Backlash,
        GetPosition,
        Temperature,
        SetPosition,
        Disconnect,
        ParamSave,
        ManualFocus,
        MaxPosition
    }
}
