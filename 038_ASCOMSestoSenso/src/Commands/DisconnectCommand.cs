/*
 * Sends the fixed text "#AD!" and ignores Parameter. Because HasSuccessString is false, the reply
 * is accepted whatever it is and no value is parsed from it.
 */
namespace ASCOM.SestoSenso.Commands
{
    using System.Text.RegularExpressions;

    internal class DisconnectCommand : ICommand
    {
        /// <summary>
        /// SuccessString is consulted only when this flag is true, so "ADok!" is never compared
        /// against a reply.
        /// </summary>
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
                return "ADok!";
            }
        }

        public string GetCommandString()
        {
            return "#AD!";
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
