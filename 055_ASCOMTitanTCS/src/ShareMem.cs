using System;
using System.IO;
using System.IO.MemoryMappedFiles;
using System.Runtime.InteropServices;

namespace ASCOM.TitanTCS
{
    /// <summary>
    /// The mount state that the server publishes in shared memory for each port it has open.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct MountInfo
    {
        public double RA;            // hours
        public double DEC;           // degrees
        public double GuideRate;     // times the sidereal rate
        public double SpeedRA;       // times the sidereal rate: 1 tracking, 0 stopped, large while slewing
        public double SpeedDEC;      // times the sidereal rate
        public int Parking;          // 0 unparked, 1 parking, 99 parked
        public int MountType;        // 0 German equatorial, 1 alt-az
        public int TrackingStop;     // 0 tracking, else stopped
        public bool FlippedFlag;     // past a meridian flip
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct TcsInfo
    {
        public MountInfo mount;

        public void Init()
        {
            mount = new MountInfo();
            mount.GuideRate = 0.5;
        }
    }

    /// <summary>
    /// Reads the server's shared memory: a memory-mapped file named after the port, in the temp folder.
    /// </summary>
    public class ShareMem
    {
        readonly FileLogger fl;
        MemoryMappedFile map;
        MemoryMappedViewAccessor view;

        public ShareMem(FileLogger fl)
        {
            this.fl = fl;
        }

        public static int Size
        {
            get { return Marshal.SizeOf(typeof(TcsInfo)); }
        }

        /// <summary>The file that holds the shared memory of a port.</summary>
        public static string FileName(string port)
        {
            string name = port ?? "";
            foreach (char c in Path.GetInvalidFileNameChars())
            {
                name = name.Replace(c, '_');
            }
            return Path.Combine(Path.GetTempPath(), "ASCOM.TitanTCS." + name + ".shm");
        }

        public bool Open(string port)
        {
            Close();
            try
            {
                FileStream fs = new FileStream(FileName(port), FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                map = MemoryMappedFile.CreateFromFile(fs, null, 0, MemoryMappedFileAccess.Read, null, HandleInheritability.None, false);
                view = map.CreateViewAccessor(0, Size, MemoryMappedFileAccess.Read);
                fl.WriteLine(LogType.Transaction, "ShareMem::Open({0}) => Success!", port);
                return true;
            }
            catch (Exception e) when (e is IOException || e is UnauthorizedAccessException || e is ArgumentException)
            {
                Close();
                fl.WriteLine(LogType.Transaction, "ShareMem::Open({0}) => Fail! : {1}", port, e.Message);
                return false;
            }
        }

        public void Close()
        {
            if (view != null)
            {
                view.Dispose();
                view = null;
            }
            if (map != null)
            {
                map.Dispose();
                map = null;
            }
        }

        public bool Read(ref TcsInfo info)
        {
            MemoryMappedViewAccessor v = view;
            if (v == null)
            {
                return false;
            }

            byte[] buffer = new byte[Size];
            v.ReadArray(0, buffer, 0, buffer.Length);
            GCHandle h = GCHandle.Alloc(buffer, GCHandleType.Pinned);
            try
            {
                info = (TcsInfo)Marshal.PtrToStructure(h.AddrOfPinnedObject(), typeof(TcsInfo));
            }
            finally
            {
                h.Free();
            }
            return true;
        }
    }
}
