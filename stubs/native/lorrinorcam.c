/* Stand-in for lorrinorcam.dll, the camera SDK under the Lorrinor name: 011's DllUtil (the Renbemex filter wheel's)
   loads it from beside the driver before the first device call. Those calls reach the SDK stand-in (toupcam.c,
   libtoupcam.so) through the managed wrapper stand-in; nothing is imported from this name. */
