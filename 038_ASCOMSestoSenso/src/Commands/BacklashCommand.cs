/*
 * Builds the serial command that sends a backlash value as three digits. It expects the exact
 * reply "SBok!" and extracts no value from the reply.
 */
namespace ASCOM.SestoSenso.Commands
{
    using System;
    using System.Text.RegularExpressions;

    internal class BacklashCommand : ICommand
    {
        public int Parameter { get; set; }

        public string GetCommandString()
        {
            // Values outside 0 to 255 throw before any formatting. For example, Parameter 5 gives
            // "#SB005!", while 256 throws instead of producing a four-digit field.
            if ((this.Parameter < 0) || (this.Parameter > 255))
            {
                throw new InvalidOperationException("Parameter value should be in 0-255 range.");
            }

            return string.Format("#SB{0:D3}!", this.Parameter);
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
                return "SBok!";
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
