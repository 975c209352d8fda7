namespace ASCOM.LORMELOR.APP.Utils
{
    internal static class ArrayRotator
    {
        /// <summary>
        /// Turns an image held as [x, y] (y down) a quarter turn clockwise: src[x, y] goes to dest[height - 1 - y, x], so a
        /// width x height source gives a height x width result.
        /// </summary>
        internal static T[,] Clockwise<T>(T[,] src)
        {
            int width = src.GetLength(0), height = src.GetLength(1);
            T[,] dest = new T[height, width];
            for (int x = 0; x < width; x++)
                for (int y = 0; y < height; y++)
                    dest[height - 1 - y, x] = src[x, y];
            return dest;
        }
    }
}
