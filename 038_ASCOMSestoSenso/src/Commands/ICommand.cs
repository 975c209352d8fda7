/*
 * Describes one device command: its wire text, an optional exact acknowledgement, and an optional
 * regex with a "value" group.
 */
namespace ASCOM.SestoSenso.Commands
{
    using System.Text.RegularExpressions;

    internal interface ICommand
    {
        int Parameter { get; set; }

        string GetCommandString();

        bool HasSuccessString { get; }

        string SuccessString { get; }

        bool HasValueRegex { get; }

        Regex ValueRegex { get; }
    }
}
