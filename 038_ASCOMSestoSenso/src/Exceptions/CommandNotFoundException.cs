namespace ASCOM.SestoSenso.Exceptions
{
    using System;

    /// <summary>
    /// Thrown by CommandFactory for a command kind that it holds no instance for.
    /// </summary>
    internal class CommandNotFoundException : Exception
    {
        public CommandNotFoundException(string message) : base(message)
        {
        }
    }
}
