/*
 * Sends a position value as seven digits after "#SP" and requires the exact reply "SPok!".
 */
namespace ASCOM.SestoSenso.Commands
{
    using System;
    using System.Text.RegularExpressions;

    internal class SetPositionCommand : ICommand
    {
        public bool HasSuccessString
        {
            get
            {
                return true;
            }
        }

        public int Parameter { get; set; }

        public string SuccessString
        {
            get
            {
                return "SPok!";
            }
        }

        public string GetCommandString()
        {
            // Uses the same range check as MoveCommand: values outside 0 to
            // Constants.MaxFocuserRange throw. For example, 42 becomes "#SP0000042!".
            if ((this.Parameter < 0) || (this.Parameter > Constants.MaxFocuserRange))
            {
                throw new InvalidOperationException(string.Format("Parameter value should be in 0-{0} range.", Constants.MaxFocuserRange));
            }

            return string.Format("#SP{0:D7}!", this.Parameter);
        }

        public bool HasValueRegex
        {
            get
            {
                return false;
            }
        }

        public Regex ValueRegex
        {
            get
            {
                return null;
            }
        }
    }
}
