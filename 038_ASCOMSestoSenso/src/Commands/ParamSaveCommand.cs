/*
 * Sends "#PS!" and requires the exact reply "PSok!". Parameter is ignored and no value is
 * extracted.
 */
namespace ASCOM.SestoSenso.Commands
{
    using System.Text.RegularExpressions;

    internal class ParamSaveCommand : ICommand
    {
        public bool HasSuccessString
        {
            get
            {
                // True makes CheckReceived throw a DriverException for any reply other than
                // "PSok!".
                return true;
            }
        }

        public int Parameter { get; set; }

        public string SuccessString
        {
            get
            {
                return "PSok!";
            }
        }

        public string GetCommandString()
        {
            return "#PS!";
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
