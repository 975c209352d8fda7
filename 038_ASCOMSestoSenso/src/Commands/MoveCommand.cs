/*
 * Builds the go-to command, which sends the target position as seven digits and requires the reply
 * "GTok!".
 */
namespace ASCOM.SestoSenso.Commands
{
    using System;
    using System.Text.RegularExpressions;

    internal class MoveCommand : ICommand
    {
        public int Parameter { get; set; }

        public string GetCommandString()
        {
            // Targets outside 0 to Constants.MaxFocuserRange throw before anything is sent. An
            // accepted target of 1234 becomes "#GT0001234!".
            if ((this.Parameter < 0) || (this.Parameter > Constants.MaxFocuserRange))
            {
                throw new InvalidOperationException(string.Format("Parameter value should be in 0-{0} range.", Constants.MaxFocuserRange));
            }

            return string.Format("#GT{0:D7}!", this.Parameter);
        }

        public bool HasSuccessString
        {
            get
            {
                return true;
            }
        }

        public string SuccessString
        {
            get
            {
                return "GTok!";
            }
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
