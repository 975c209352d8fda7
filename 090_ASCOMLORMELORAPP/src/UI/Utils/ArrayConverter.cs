namespace ASCOM.LORMELOR.APP.Utils
{
    internal static class ArrayConverter
    {
        /// <summary>
        /// One inner array per first index, in order: jagged[i][j] = src[i, j].
        /// </summary>
        internal static T[][] ToJaggedArray<T>(T[,] src)
        {
            T[][] jagged = new T[src.GetLength(0)][];
            for (int i = 0; i < jagged.Length; i++)
            {
                jagged[i] = new T[src.GetLength(1)];
                for (int j = 0; j < jagged[i].Length; j++)
                    jagged[i][j] = src[i, j];
            }
            return jagged;
        }
    }
}
