using System;
using System.Runtime.InteropServices;

namespace ASCOM.ElbeRa
{
	/// <summary>
	/// The COM class factory of one served class. Server registers one for each served class, suspended until
	/// ResumeClassObjects; COM then asks it for new objects and for server locks.
	/// </summary>
	[ComVisible(false)]
	public class ClassFactory : IClassFactory
	{
		const uint CLSCTX_LOCAL_SERVER = 0x4;
		const uint REGCLS_MULTIPLEUSE = 1;
		const uint REGCLS_SUSPENDED = 4;
		const int CLASS_E_NOAGGREGATION = unchecked((int)0x80040110);

		private readonly Type m_ClassType;
		private Guid m_ClassId;
		private uint m_Cookie;

		[DllImport("ole32.dll")]
		static extern int CoRegisterClassObject(ref Guid rclsid, [MarshalAs(UnmanagedType.IUnknown)] object pUnk, uint dwClsContext, uint flags, out uint lpdwRegister);

		[DllImport("ole32.dll")]
		static extern int CoRevokeClassObject(uint dwRegister);

		[DllImport("ole32.dll")]
		static extern int CoResumeClassObjects();

		[DllImport("ole32.dll")]
		static extern int CoSuspendClassObjects();

		public ClassFactory(Type type)
		{
			m_ClassType = type;
			m_ClassId = Marshal.GenerateGuidForType(type);
		}

		/// <summary>
		/// Registers this factory for the class's CLSID; it serves no client before ResumeClassObjects.
		/// </summary>
		public bool RegisterClassObject()
		{
			return CoRegisterClassObject(ref m_ClassId, this, CLSCTX_LOCAL_SERVER, REGCLS_MULTIPLEUSE | REGCLS_SUSPENDED, out m_Cookie) == 0;
		}

		public bool RevokeClassObject()
		{
			return CoRevokeClassObject(m_Cookie) == 0;
		}

		public static bool ResumeClassObjects()
		{
			return CoResumeClassObjects() == 0;
		}

		public static bool SuspendClassObjects()
		{
			return CoSuspendClassObjects() == 0;
		}

		void IClassFactory.CreateInstance(IntPtr pUnkOuter, ref Guid riid, out IntPtr ppvObject)
		{
			ppvObject = IntPtr.Zero;
			if (pUnkOuter != IntPtr.Zero)
				Marshal.ThrowExceptionForHR(CLASS_E_NOAGGREGATION);

			// The new object counts itself on the server (ReferenceCountedObjectBase).
			IntPtr unknown = Marshal.GetIUnknownForObject(Activator.CreateInstance(m_ClassType));
			try
			{
				Marshal.ThrowExceptionForHR(Marshal.QueryInterface(unknown, ref riid, out ppvObject));
			}
			finally
			{
				Marshal.Release(unknown);
			}
		}

		void IClassFactory.LockServer(bool fLock)
		{
			if (fLock)
				Server.CountLock();
			else
				Server.UncountLock();
			Server.ExitIf();
		}
	}
}
