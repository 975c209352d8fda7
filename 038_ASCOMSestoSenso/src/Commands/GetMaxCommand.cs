/*
 * Sends "#QM!" to read the device maximum. The reply has no fixed acknowledgement, and ValueRegex
 * pulls the number out of it.
 */
namespace ASCOM.SestoSenso.Commands
{
    using System.Text.RegularExpressions;

    internal class GetMaxCommand : ICommand
    {
        public bool HasSuccessString
        {
            get
            {
                return false;
            }
        }

        public int Parameter { get; set; }

        public string SuccessString
        {
            get
            {
                return string.Empty;
            }
        }

        public string GetCommandString()
        {
            return "#QM!";
        }

        public bool HasValueRegex
        {
            get
            {
                return true;
            }
        }

        public Regex ValueRegex
        {
            get
            {
                // Captures the text between "QM;" and the first "!", so "QM;50000!" yields
                // "50000". A new Regex is built on every read.
                return new Regex(@"^QM;(?<value>.*?)!");
            }
        }
    }
}
