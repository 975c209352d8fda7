// Stand-in for the ASCOM Platform's ASCOM.Utilities.Exceptions and ASCOM.Utilities.Interfaces namespaces:
// the exception types that the project's files throw or catch by these names, and the logger interface.
using System;

namespace ASCOM.Utilities.Exceptions
{
    /// <summary>Base of the utilities' own exceptions.</summary>
    public class HelperException : Exception
    {
        public HelperException() { }
        public HelperException(string message) : base(message) { }
        public HelperException(string message, Exception inner) : base(message, inner) { }
    }

    public class InvalidValueException : HelperException
    {
        public InvalidValueException(string message) : base(message) { }
    }

    public class DriverNotRegisteredException : HelperException
    {
        public DriverNotRegisteredException(string message) : base(message) { }
    }

    public class SerialPortInUseException : HelperException
    {
        public SerialPortInUseException(string message) : base(message) { }
    }
}

namespace ASCOM.Utilities.Interfaces
{
    /// <summary>What a trace logger offers (TraceLogger implements it).</summary>
    public interface ITraceLogger
    {
        bool Enabled { get; set; }
        void LogMessage(string Identifier, string Message);
    }
}
