using System;

namespace ZenvoLix
{
    /// <summary>
    /// Sends a query to every device that can hear it and hands each reply, with the id of the device that sent
    /// it, to onResponse; Find returns when the search is over.
    /// </summary>
    public interface IDeviceFinder<Tid>
    {
        void Find( byte[] query, Action<Tid, byte[]> onResponse );
    }
}
