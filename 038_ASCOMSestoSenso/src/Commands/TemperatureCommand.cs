/*
 * Sends the fixed text "#QT!" with neither a success string nor a value regex. CheckReceived
 * accepts any reply, and any parsing uses the whole reply line.
 */
namespace ASCOM.SestoSenso.Commands
{
    using System.Text.RegularExpressions;

    internal class TemperatureCommand : ICommand
    {
        /// <summary>
        /// Not used in the command string.
        /// </summary>
        public int Parameter { get; set; }

        public string GetCommandString()
        {
            return "#QT!";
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
