/*
 * Returns the command object for a Commands value.
 */
namespace ASCOM.SestoSenso.Commands
{
    internal interface ICommandFactory
    {
        ICommand GetCommand(Commands command);
    }
}
