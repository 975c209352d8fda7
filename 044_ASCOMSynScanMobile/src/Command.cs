/*
 * Holds a command name and its ordered arguments; Eq requires the same name and the same argument
 * texts in the same order.
 */
using System;
using System.Linq;


namespace ASCOM.SynScanMobile
{
    internal struct Command
    {
        public string Cmd;
        public Argument[] Args;

        public Command( string cmd, params Argument[] args )
        {
            Cmd = cmd;
            Args = args;
        }

        public bool Eq( Command otherCommand )
            => (Cmd == otherCommand.Cmd) && (Args.SequenceEqual( otherCommand.Args ));
    }
}
