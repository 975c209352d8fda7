/*
 * Counts users per hardware id in a dictionary guarded by one lock. Create builds the object on
 * the first request for an id and raises Count on each call. Disconnect lowers Count and, at zero,
 * removes and disposes the object.
 */
using System.Collections.Generic;

namespace ASCOM.NiteCrawler
{
    /// <summary>
    /// Hands out one NiteCrawlerHardware per hardware id, shared by the Focuser and the Rotator;
    /// the last Disconnect of an id releases its hardware.
    /// </summary>
    public static class SharedResources
    {
        private static readonly object lockObject = new object();
        private static readonly Dictionary<string, NiteCrawlerHardware> hardware = new Dictionary<string, NiteCrawlerHardware>();

        public static NiteCrawlerHardware Create(string hardwareId)
        {
            lock (lockObject)
            {
                NiteCrawlerHardware niteCrawler;
                // A later Create with the same id returns the same instance, so both devices share
                // its state.
                if (!hardware.TryGetValue(hardwareId, out niteCrawler))
                {
                    niteCrawler = new NiteCrawlerHardware(hardwareId);
                    hardware.Add(hardwareId, niteCrawler);
                }
                niteCrawler.Count++;
                Log.Message("SharedResources", "Create {0}, count {1}", hardwareId, niteCrawler.Count);
                return niteCrawler;
            }
        }

        public static void Disconnect(string hardwareId)
        {
            lock (lockObject)
            {
                NiteCrawlerHardware niteCrawler;
                // An unknown or already released id returns without changing anything.
                if (!hardware.TryGetValue(hardwareId, out niteCrawler))
                    return;
                niteCrawler.Count--;
                Log.Message("SharedResources", "Disconnect {0}, count {1}", hardwareId, niteCrawler.Count);
                if (niteCrawler.Count > 0)
                    return;
                // The entry is removed before Dispose so that the next Create for this id builds a
                // new object.
                hardware.Remove(hardwareId);
                niteCrawler.Dispose();
            }
        }
    }
}
