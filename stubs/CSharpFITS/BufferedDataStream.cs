// Stand-in for CSharpFITS's nom.tam.util.BufferedDataStream and ArrayFuncs, as 090's driver uses them: the buffered
// stream over the file that a Fits writes to, and the test for an array of arrays.
using System;
using System.IO;

namespace nom.tam.util
{
    public class BufferedDataStream : ArrayDataIO
    {
        readonly Stream stream;

        public BufferedDataStream(Stream s)
        {
            stream = new BufferedStream(s);
        }

        internal void Write(byte[] bytes) => stream.Write(bytes, 0, bytes.Length);

        public void Flush() => stream.Flush();

        public void Close() => stream.Close();
    }

    public static class ArrayFuncs
    {
        public static bool IsArrayOfArrays(object o) => o is Array a && a.GetType().GetElementType().IsArray;
    }
}
