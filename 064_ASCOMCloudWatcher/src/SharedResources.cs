/*
 * Holds one mutable static timestamp shared across the whole process.
 */
using System;

namespace ASCOM.CloudWatcher
{
    public static class SharedResources
    {
        /// <summary>
        /// Starts at a fixed past date until code reassigns it.
        /// </summary>
        public static DateTime last_appended = new DateTime(1999, 1, 12);
    }
}
