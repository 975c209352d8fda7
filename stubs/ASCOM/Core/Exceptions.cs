// Stand-in for the ASCOM Platform exceptions (namespace ASCOM): the exceptions that drivers throw to
// their clients, each carrying its ASCOM error number (Number, also set as HResult).
using System;
using System.Runtime.InteropServices;

namespace ASCOM
{
    /// <summary>The ASCOM error numbers.</summary>
    public static class ErrorCodes
    {
        /// <summary>
        /// Only these codes exist in this stub; the Platform's ErrorCodes defines more, such as
        /// UnspecifiedError.
        /// </summary>
        public const int NotImplemented = unchecked((int)0x80040400);
        public const int InvalidValue = unchecked((int)0x80040401);
        public const int ValueNotSet = unchecked((int)0x80040402);
        public const int NotConnected = unchecked((int)0x80040407);
        public const int InvalidWhileParked = unchecked((int)0x80040408);
        public const int InvalidOperationException = unchecked((int)0x8004040B);
        public const int ActionNotImplementedException = unchecked((int)0x8004040C);
        public const int DriverBase = unchecked((int)0x80040500);
    }

    /// <summary>A driver error with its ASCOM error number.</summary>
    public class DriverException : Exception
    {
        public DriverException() : this("Driver error") { }
        public DriverException(string message) : this(message, ErrorCodes.DriverBase, null) { }
        public DriverException(string message, Exception inner) : this(message, ErrorCodes.DriverBase, inner) { }
        public DriverException(string message, int number) : this(message, number, null) { }
        public DriverException(string message, int number, Exception inner) : base(message, inner) { HResult = number; }

        /// <summary>The ASCOM error number.</summary>
        public int Number => HResult;
    }

    /// <summary>
    /// The Platform's NotImplementedException also exposes the member name as PropertyOrMethod.
    /// This stub keeps the name only inside the message text.
    /// </summary>
    public class NotImplementedException : DriverException
    {
        public NotImplementedException() : this("This member") { }
        public NotImplementedException(string propertyOrMethod) : base(propertyOrMethod + " is not implemented in this driver.", ErrorCodes.NotImplemented) { }
    }

    /// <summary>
    /// The Platform's class also keeps the property name and the read or write flag as the
    /// properties Property and AccessorSet. Here both survive only in the message text.
    /// </summary>
    public class PropertyNotImplementedException : DriverException
    {
        public PropertyNotImplementedException() : base("This property is not implemented in this driver.", ErrorCodes.NotImplemented) { }
        public PropertyNotImplementedException(string property) : base(property + " is not implemented in this driver.", ErrorCodes.NotImplemented) { }
        public PropertyNotImplementedException(string property, bool accessorSet)
            : base("Property " + (accessorSet ? "write " : "read ") + property + " is not implemented in this driver.", ErrorCodes.NotImplemented) { }
    }

    public class MethodNotImplementedException : DriverException
    {
        public MethodNotImplementedException(string method) : base("Method " + method + " is not implemented in this driver.", ErrorCodes.NotImplemented) { }
    }

    public class ActionNotImplementedException : DriverException
    {
        public ActionNotImplementedException(string action) : base("Action " + action + " is not implemented in this driver.", ErrorCodes.ActionNotImplementedException) { }
    }

    public class InvalidValueException : DriverException
    {
        public InvalidValueException() : base("Invalid value.", ErrorCodes.InvalidValue) { }
        public InvalidValueException(string message) : base(message, ErrorCodes.InvalidValue) { }
        public InvalidValueException(string message, Exception inner) : base(message, ErrorCodes.InvalidValue, inner) { }
        public InvalidValueException(string propertyOrMethod, string value, string range)
            : base(propertyOrMethod + " - '" + value + "' is an invalid value. The valid range is: " + range + ".", ErrorCodes.InvalidValue) { }
        public InvalidValueException(string propertyOrMethod, string value, string minimum, string maximum) : this(propertyOrMethod, value, minimum + " to " + maximum) { }
    }

    public class ValueNotSetException : DriverException
    {
        public ValueNotSetException(string propertyOrMethod) : base(propertyOrMethod + " value has not been set.", ErrorCodes.ValueNotSet) { }
    }

    public class NotConnectedException : DriverException
    {
        public NotConnectedException() : this("The device is not connected.") { }
        public NotConnectedException(string message) : base(message, ErrorCodes.NotConnected) { }
        public NotConnectedException(string message, Exception inner) : base(message, ErrorCodes.NotConnected, inner) { }
    }

    public class ParkedException : DriverException
    {
        public ParkedException() : this("The operation is not allowed while the device is parked.") { }
        public ParkedException(string message) : base(message, ErrorCodes.InvalidWhileParked) { }
    }

    public class InvalidOperationException : DriverException
    {
        public InvalidOperationException() : this("The operation is not valid now.") { }
        public InvalidOperationException(string message) : base(message, ErrorCodes.InvalidOperationException) { }
        public InvalidOperationException(string message, Exception inner) : base(message, ErrorCodes.InvalidOperationException, inner) { }
    }

    /// <summary>A COM error that came back from a driver called through ASCOM.DriverAccess.</summary>
    public class DriverAccessCOMException : COMException
    {
        public DriverAccessCOMException(string message, int errorCode, Exception inner) : base(message, inner) { HResult = errorCode; }
    }
}
