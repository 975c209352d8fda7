/*
 * Passes commands to the base conversation and turns its library errors into ASCOM driver
 * exceptions. Converse maps an error response by its code and maps a timeout to a DriverException.
 * For an unimplemented command, it walks the call stack past the frames of the two
 * conversation-manager classes to find the outside caller. It then reports
 * property-not-implemented for a property getter or setter, and method-not-implemented otherwise.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using ZenvoLix;
using ZenvoLix.SSMConversation;

namespace ASCOM.SynScanMobile
{
    internal class AscomConversationManager : ConversationManager
    {
        public AscomConversationManager(IConnectionSettings connectionSettings, ILogger logger)
            : base(connectionSettings, logger)
        {
        }

        public override ConverseResult Converse(Command command, ArgsChecker argsChecker = null, ConverseParams convParams = null)
        {
            try {
                return base.Converse(command, argsChecker, convParams);
            }
            catch (ErrorResponseException e)
            {
                // Each listed response code maps to one ASCOM exception type, and any other code
                // becomes a generic DriverException.
                switch (e.ResponseCode)
                {
                    case ResponseCode.Unimplemented:
                        Exception excep = null;
                        // The set names the classes whose frames are skipped, so a call made
                        // through base.Converse is charged to the outside member that started it.
                        switch (GetOutsideCallerType(new HashSet<Type> { typeof(AscomConversationManager), typeof(ConversationManager) }))
                        {
                            case CallerType.Getter:
                                excep = new PropertyNotImplementedException("", false);
                                break;
                            case CallerType.Setter:
                                excep = new PropertyNotImplementedException("", true);
                                break;
                            case CallerType.Method:
                                excep = new MethodNotImplementedException("");
                                break;
                        }
                        throw excep;
                    case ResponseCode.InvalidOperation:
                        throw new InvalidOperationException();
                    case ResponseCode.InvalidValue:
                        throw new InvalidValueException();
                    default:
                        throw new DriverException("Invalid response");
                }
            }
            catch (ZenvoLix.SSMConversation.TimeoutException)
            {
                throw new DriverException("Conversation timeout");
            }
        }

        enum CallerType { Method, Getter, Setter}

        private static CallerType GetOutsideCallerType(ISet<Type> insideClasses)
        {
            MethodBase caller = null;
            StackTrace trace = new StackTrace();
            // Frame 0 is this method itself, so the search starts at 1; the loop has no bound and
            // stops at the first frame declared outside the given classes.
            for (int i = 1; ; i++)
            {
                caller = trace.GetFrame(i).GetMethod();
                if (!insideClasses.Contains(caller.DeclaringType))
                    break;
            }
            // Property accessors are special-name methods named get_ or set_, so a caller named
            // get_Tracking gives Getter; any other special-name method gives Setter.
            if (caller.IsSpecialName)
                return caller.Name.StartsWith("get_") ? CallerType.Getter : CallerType.Setter;
            else
                return CallerType.Method;
        }
    }
}
