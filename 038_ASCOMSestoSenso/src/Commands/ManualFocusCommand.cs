/*
 * Sends "#MF!" and requires the exact reply "MFok!". Parameter is ignored and no value is
 * extracted.
 */
namespace ASCOM.SestoSenso.Commands
{
    using System.Text.RegularExpressions;

    internal class ManualFocusCommand : ICommand
    {
        /// <summary>
        /// True makes CheckReceived throw a DriverException for any reply other than "MFok!".
        /// </summary>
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
                return "MFok!";
            }
        }

        public string GetCommandString()
        {
            return "#MF!";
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
