namespace V4NET
{
	using System;
	using System.Runtime.InteropServices;

	internal unsafe delegate void* KernelCall();

	public static class Module1
	{
		/// <summary>While set, Valentina.WriteToLog flushes the log after each message.</summary>
		public static bool gV4NET_FlushLog;

		/// <summary>Logs the return of the method that calls it.</summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public static void log_return()
		{
			System.Reflection.MethodBase vCaller = new System.Diagnostics.StackFrame(1).GetMethod();
			Valentina.WriteToLog(vCaller.DeclaringType.Name + "." + vCaller.Name + " returns");
		}

		[DllImport("kernel32")]
		public static extern unsafe int IsBadReadPtr(void *lp, nuint ucb);

		/// <summary>Runs a kernel call; a kernel error reaches the caller as a VException with the kernel's code.</summary>
		internal static T Kernel<T>(Func<T> inCall)
		{
			try {
				return inCall();
			}
			catch (fbl.Error e) {
				throw new VException(e.HResult, e.Message);
			}
		}

		internal static unsafe void *KernelPtr(KernelCall inCall) { return (void *)Kernel(() => (IntPtr)inCall()); }

		internal static void Kernel(Action inCall) { Kernel(() => { inCall(); return 0; }); }

		internal static unsafe fbl.Set *Set(IVSet inSet) { return inSet == null ? null : inSet.__getInternalPointer(); }
	}

	/// <summary>The Windows bitmap header, 40 bytes.</summary>
	[StructLayout(LayoutKind.Sequential)]
	public struct tagBITMAPINFOHEADER
	{
		public uint biSize;
		public int biWidth;
		public int biHeight;
		public ushort biPlanes;
		public ushort biBitCount;
		public uint biCompression;
		public uint biSizeImage;
		public int biXPelsPerMeter;
		public int biYPelsPerMeter;
		public uint biClrUsed;
		public uint biClrImportant;
	}
}
