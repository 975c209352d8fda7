/*
 * Maps each Commands value to a command object that a static dictionary builds once, so every
 * request for the same value returns the same instance.
 */
namespace ASCOM.SestoSenso.Commands
{
    using System.Collections.Generic;
    using ASCOM.SestoSenso.Exceptions;

    internal class CommandFactory : ICommandFactory
    {
        /// <summary>
        /// All eleven Commands values have an entry here. Because instances are shared, a Parameter
        /// set by one caller stays on the object for the next caller that fetches the same command.
        /// </summary>
        private static Dictionary<Commands, ICommand> commandsDictionary = new Dictionary<Commands, ICommand>()
        {
            { Commands.Init, new InitCommand() },
            { Commands.Halt, new HaltCommand() },
            { Commands.Move, new MoveCommand() },
            { Commands.Backlash, new BacklashCommand() },
            { Commands.GetPosition, new GetPositionCommand() },
            { Commands.Temperature, new TemperatureCommand() },
            { Commands.SetPosition, new SetPositionCommand() },
            { Commands.Disconnect, new DisconnectCommand() },
            { Commands.ParamSave, new ParamSaveCommand() },
            { Commands.ManualFocus, new ManualFocusCommand() },
            { Commands.MaxPosition, new GetMaxCommand() }
        };

        public ICommand GetCommand(Commands command)
        {
            ICommand result;
            if (commandsDictionary.TryGetValue(command, out result))
            {
                return result;
            }

            // Reached only for a value with no entry, such as an integer cast to Commands outside
            // the declared names.
            throw new CommandNotFoundException(string.Format("Command {0} not found.", command.ToString()));
        }
    }
}
