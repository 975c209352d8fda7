/*
 * Sends the fixed text "#QP!" with neither a success string nor a value regex. CheckReceived
 * therefore accepts any reply, and any parsing uses the whole line.
 */
namespace ASCOM.SestoSenso.Commands
{
    using System.Text.RegularExpressions;

    internal class GetPositionCommand : ICommand
    {
        /// <summary>
        /// Not used in the command string, which never changes.
        /// </summary>
        public int Parameter { get; set; }

        public string GetCommandString()
        {
            return "#QP!";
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
