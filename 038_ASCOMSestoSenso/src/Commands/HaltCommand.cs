/*
 * Sends "#MA!" and requires the exact reply "MAok!". ComPortDevice sends this object to stop an
 * asynchronous command when it is cancelled.
 */
namespace ASCOM.SestoSenso.Commands
{
    using System.Text.RegularExpressions;

    internal class HaltCommand : ICommand
    {
        /// <summary>
        /// Ignored, because the command text is fixed.
        /// </summary>
        public int Parameter { get; set; }

        public string GetCommandString()
        {
            return "#MA!";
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
                return "MAok!";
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
