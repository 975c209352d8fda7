/*
 * Ties each instance to the server's object count: the constructor counts it, and the finalizer,
 * which runs only when the garbage collector collects it, uncounts it and then calls
 * Server.ExitIf.
 */
using System.Runtime.InteropServices;
using System.Threading; // for reset events
using ASCOM;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;

namespace ASCOM.SelteDex
{
    [ComVisible(false)]
    public class ReferenceCountedObjectBase
    {
        public ReferenceCountedObjectBase()
        {
            Server.CountObject();
        }
        ~ReferenceCountedObjectBase()
        {
            ASCOM.SelteDex.Server.UncountObject();
            ASCOM.SelteDex.Server.ExitIf();
        }

    }
}
