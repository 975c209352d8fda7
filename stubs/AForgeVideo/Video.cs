// Stand-in for AForge.Video (AForge.NET): the new-frame event that a video source raises for each frame.
using System;
using System.Drawing;

namespace AForge.Video
{
    /// <summary>A frame from a video source; the source reuses or disposes of it once the handlers return.</summary>
    public class NewFrameEventArgs : EventArgs
    {
        public NewFrameEventArgs(Bitmap frame) { Frame = frame; }

        public Bitmap Frame { get; }
    }

    public delegate void NewFrameEventHandler(object sender, NewFrameEventArgs eventArgs);
}
