/*
 * Sends the fixed text "#QF!" with neither a success string nor a value regex, so the reply is
 * returned unchecked and unparsed.
 */
namespace ASCOM.SestoSenso.Commands
{
    using System.Text.RegularExpressions;

    internal class InitCommand : ICommand
    {
        /// <summary>
        /// Plays no part in the command string.
        /// </summary>
        public int Parameter { get; set; }

        public string GetCommandString()
        {
            return "#QF!";
        }

        public bool HasSuccessString
        {
            get
            {
                return false;
            }
        }

        public string SuccessString
        {
            get
            {
                return string.Empty;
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
