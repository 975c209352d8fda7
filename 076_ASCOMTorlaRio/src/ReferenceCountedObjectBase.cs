using System.Runtime;
using System.Runtime.InteropServices;

namespace ASCOM.TorlaRio
{
    [ComVisible(false)]					// Hide this class from COM
    /// <summary>
    /// Base class for all reference counted COM objects.  This ensures that the driver DLL cannot be
    /// unloaded while a client has references to one or more objects.  The inclusion of a destructor
    /// increments the COM reference count of the driver which then stops COM from unloading it.
    /// </summary>
    /// <remarks>>If any of the objects have a non-trivial Dispose() method, this method SHOULD be called
    /// from the destructor for the benefit of languages that allow objects to be destroyed by falling 
    /// out of scope instead of requiring the Dispose() to be called</remarks>
    public class ReferenceCountedObjectBase
    {
        /// <summary>
        /// Default constructor - increments the reference count
        /// </summary>
        public ReferenceCountedObjectBase()
        {
            // Each instance keeps the server loaded until the finalizer below runs.
            Server.CountObject();		// Count this object
        }

        /// <summary>
        /// Destructor - checks whether the driver should be unloaded
        /// </summary>
        /// <remarks>>If any of the objects have a non-trivial Dispose() method, this method SHOULD be called
        /// from the destructor for the benefit of languages that allow objects to be destroyed by falling 
        /// out of scope instead of requiring the Dispose() to be called</remarks>
        ~ReferenceCountedObjectBase()
        {
            // Runs on the finalizer thread, possibly long after the client released the object, so
            // server shutdown is delayed until garbage collection.
            Server.UncountObject();		// Uncount this object
            Server.ExitIf();				// Terminate if this is the last object and the lock count is 0
        }
    }
}
