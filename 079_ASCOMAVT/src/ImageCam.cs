namespace ASCOM.AVT
{
    /// <summary>
    /// One grabbed image as the camera layer keeps it: its size, the image and raw buffers, and the time it was
    /// taken, each part as text.
    /// </summary>
    public class ImageCam
    {
        public int Width;
        public int Height;
        public byte[] Buffer;
        public bool IsColor;
        public byte[] RawBuffer;
        public string Day, Month, Year, Hour, Minute, Second, Millisecond, Ticks;

        public ImageCam(int width, int height, byte[] buffer, bool isColor, byte[] rawBuffer, string day, string month,
                        string year, string hour, string minute, string second, string millisecond, string ticks)
        {
            Width = width;
            Height = height;
            Buffer = buffer;
            IsColor = isColor;
            RawBuffer = rawBuffer;
            Day = day;
            Month = month;
            Year = year;
            Hour = hour;
            Minute = minute;
            Second = second;
            Millisecond = millisecond;
            Ticks = ticks;
        }
    }
}
