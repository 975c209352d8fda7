/*
 * Shares a small block of color-filter-wheel state with other processes through a named Win32 file
 * mapping backed by the paging file. init_filter must run first: it creates or opens the 1024-byte
 * mapping, maps a view, and writes six starting ints. Each setter then copies all six ints out,
 * changes one slot and writes all six back, so the other slots keep what other users of the
 * mapping wrote. Slot 0 holds the status, slot 4 the position and slot 5 the can-query flag, while
 * slots 2 and 3 are used at init and close. close_filter, also called from the finalizer, unmaps
 * the view and closes the handle.
 */
using System;
using System.Runtime.InteropServices;

namespace ASCOM.PELSAVEL
{
    class ShareMemCFW
    {
        private const int ERROR_ALREADY_EXISTS = 183;
        private const int FILE_MAP_COPY = 0x0001;
        private const int FILE_MAP_WRITE = 0x0002;
        private const int FILE_MAP_READ = 0x0004;
        /// <summary>
        /// Combines write and read access, 0x2 | 0x4 = 6.
        /// </summary>
        private const int FILE_MAP_ALL_ACCESS = 0x0002 | 0x0004;
        private const int PAGE_READONLY = 0x02;
        private const int PAGE_READWRITE = 0x04;
        private const int PAGE_WRITECOPY = 0x08;
        private const int PAGE_EXECUTE = 0x10;
        private const int PAGE_EXECUTE_READ = 0x20;
        private const int PAGE_EXECUTE_READWRITE = 0x40;
        private const int SEC_COMMIT = 0x8000000;
        private const int SEC_IMAGE = 0x1000000;
        private const int SEC_NOCACHE = 0x10000000;
        private const int SEC_RESERVE = 0x4000000;
        /// <summary>
        /// A file handle of -1 makes CreateFileMapping back the mapping with the system paging
        /// file, not a disk file.
        /// </summary>
        private const int INVALID_HANDLE_VALUE = -1;
        /// <summary>
        /// Six ints take 24 bytes, which fits well inside the 1024-byte mapping.
        /// </summary>
        private const int SHARED_DATA_LENGTH = 6;

        // Below are all the DLLs we need in order to use the memory mapped file functionality
        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        public static extern IntPtr SendMessage(
            IntPtr hWnd,
            int Msg,
            int wParam, 
            IntPtr lParam);

        [DllImport("Kernel32.dll", CharSet = CharSet.Auto)]
        public static extern IntPtr CreateFileMapping(
            int hFile,
            IntPtr lpAttributes,
            uint flProtect,
            uint dwMaxSizeHi,
            uint dwMaxSizeLow,
            string lpName);
        
        [DllImport("Kernel32.dll", CharSet = CharSet.Auto)]
        public static extern IntPtr OpenFileMapping(
            int dwDesiredAccess,
            bool bInheritHandle,
            String lpName);

        [DllImport("Kernel32.dll", CharSet = CharSet.Auto)]
        public static extern IntPtr MapViewOfFile (
            IntPtr hFileMapping,
            uint dwDesiredAccess,
            uint dwFileOffsetHigh,
            uint dwFileOffsetLow,
            uint dwNumberOfBytesToMap);
        
        [DllImport("Kernel32.dll", CharSet = CharSet.Auto)]
        public static extern Boolean UnmapViewOfFile(
            IntPtr pvBaseAddress);
        
        [DllImport("Kernel32.dll", CharSet = CharSet.Auto)]
        public static extern Boolean CloseHandle(
            IntPtr handle);

        [DllImport("kernel32")]
        
        public static extern int GetLastError();
        
        // Memory mapped file handle
        private IntPtr m_hSharedMemoryFile = IntPtr.Zero;
        private IntPtr m_pwData = IntPtr.Zero;
        private bool m_bInit;
        
        // Memory mapped file size, initialize it to 1024 bytes.
        private long m_MemSize = 1024;
        
        /// <summary>
        /// Any process that opens a mapping with this same name sees the same memory.
        /// </summary>
        private string szName = "GlobalSetColorWheelMappingObject2";

        private int[] m_tmpSharedData = new int[SHARED_DATA_LENGTH];
                
        // deconstructor
        ~ShareMemCFW()
        { 
            // Safe to reach after an explicit close_filter, because m_bInit is already false by
            // then and the body is skipped.
            close_filter();
        }

        // initialization
        public void init_filter()
        {
            // szName is set only by its initializer, so this branch runs.
            if (szName.Length > 0)
            {
                m_hSharedMemoryFile = CreateFileMapping(
                INVALID_HANDLE_VALUE,
                IntPtr.Zero,
                PAGE_READWRITE,
                0,
                (uint)m_MemSize,
                szName);

                // This branch only logs; execution goes on to MapViewOfFile.
                if (m_hSharedMemoryFile == IntPtr.Zero)
                {
                    Log.LogMessage("init_filter", "CreateFileMapping of SharedMemory failed", new object[0]);
                }

                m_pwData = MapViewOfFile(
                m_hSharedMemoryFile,
                FILE_MAP_ALL_ACCESS,
                0, 0, (uint)m_MemSize);

                // On failure m_bInit stays false, so every later setter and getter only logs, and
                // close_filter does nothing.
                if (m_pwData == IntPtr.Zero)
                {
                    Log.LogMessage("init_filter", "MapViewOfFile failed", new object[0]);
                    m_bInit = false;
                    ShareMemCFW.CloseHandle(
                    m_hSharedMemoryFile);
                    return;
                }
                else
                {
                    Log.LogMessage("init_filter", "MapViewOfFile success", new object[0]);
                    m_bInit = true;
                }

                // Starting layout: status 0, slot 2 set to 1, slot 3 cleared, position -1,
                // can-query 0. These values are written whether the named mapping was just created
                // or already existed.
                m_tmpSharedData[0] = 0;
                m_tmpSharedData[1] = 0;
                m_tmpSharedData[2] = 1;
                m_tmpSharedData[3] = 0;
                m_tmpSharedData[4] = (int)-1;
                m_tmpSharedData[5] = 0;

                Marshal.Copy(m_tmpSharedData, 0, m_pwData, SHARED_DATA_LENGTH);
            }
        }

        public void set_filter_status(int cfwstatus)
        {
            if (m_bInit)
            {
                // Reading the current block first keeps the values in slots 1 to 5 and changes
                // only the status.
                Marshal.Copy(m_pwData, m_tmpSharedData, 0, SHARED_DATA_LENGTH);

                m_tmpSharedData[0] = cfwstatus;
                Marshal.Copy(m_tmpSharedData, 0, m_pwData, SHARED_DATA_LENGTH);
            }
            else
            {
                Log.LogMessage("set_filter_flag", "not Create FileMapping", new object[0]);
            }
        }

        public void set_filter_curPos(int pos)
        {
            if (m_bInit)
            {
                Marshal.Copy(m_pwData, m_tmpSharedData, 0, SHARED_DATA_LENGTH);

                // Slot 4 starts at -1 from init_filter until a position is set.
                m_tmpSharedData[4] = pos;
                Marshal.Copy(m_tmpSharedData, 0, m_pwData, SHARED_DATA_LENGTH);
            }
            else
            {
                Log.LogMessage("set_filter_status", "not Create FileMapping", new object[0]);
            }
        }

        public void set_filter_canQueryPos(int canQuery)
        {
            if (m_bInit)
            {
                Marshal.Copy(m_pwData, m_tmpSharedData, 0, SHARED_DATA_LENGTH);

                m_tmpSharedData[5] = canQuery;
                Marshal.Copy(m_tmpSharedData, 0, m_pwData, SHARED_DATA_LENGTH);
            }
            else
            {
                Log.LogMessage("set_filter_canQueryStatus", "not Create FileMapping", new object[0]);
            }
        }

        // read filter wheen status and current position
        public void get_filter_sharedData(ref int[] colorFilter)
        {
            if (m_bInit)
            {
                // colorFilter needs at least six elements, or Marshal.Copy throws. When the
                // mapping is not ready, the array is left as it was.
                Marshal.Copy(m_pwData, colorFilter, 0, SHARED_DATA_LENGTH);
            }
            else
            {
                Log.LogMessage("get_filter_color", "not Create FileMapping", new object[0]);
            }
        }

        public void close_filter()
        {
            if (m_bInit)
            {
                Marshal.Copy(m_pwData, m_tmpSharedData, 0, SHARED_DATA_LENGTH);

                // Slot 2 goes back to 0 only when slot 3 holds 1. init_filter writes 0 there and
                // no method here sets it, so this depends on another user of the mapping.
                if (m_tmpSharedData[3] == 1)
                {
                    m_tmpSharedData[2] = 0;
                    Marshal.Copy(m_tmpSharedData, 0, m_pwData, SHARED_DATA_LENGTH);
                }
                // Clearing the flag before unmapping makes a second call, such as the finalizer
                // after an explicit close, a no-op.
                m_bInit = false;
                UnmapViewOfFile(m_pwData);
                CloseHandle(m_hSharedMemoryFile);
            }
        }
    }
}
