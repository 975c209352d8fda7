using System.Runtime.Remoting.Lifetime;
using System.Runtime.InteropServices;

namespace ASCOM.ElbeRa
{
    /// <summary>
    /// Every instance is counted on the server for its whole lifetime.
    /// </summary>
    [ComVisible(false)]
    public class ReferenceCountedObjectBase
    {
        public ReferenceCountedObjectBase() 
        {
            // Counted here, uncounted in the finalizer, so the server tracks live objects.
            Server.CountObject();
        }

        /// <summary>
        /// Destructor. Automatically called by the runtime/garbage collector when the last reference to the
        /// object is released, thereby causing the object to be destroyed. 
        /// </summary>
        ~ReferenceCountedObjectBase()
        {
            // Runs on the finalizer thread whenever the collector gets to it, so the exit check
            // may come well after release.
            Server.UncountObject();
            Server.ExitIf();
        }
    }
}
