/*
 * Maps the exact strings ML_TRUE and ML_FALSE to a three-state enum; every other string, null
 * included, gives ML_NONE.
 */
namespace ASCOM.TorlaRio
{
    public class Common
    {
        public enum ML_BOOL
        {
            ML_TRUE = 0,
            ML_FALSE = 1,
            ML_NONE = 2,
        }

        /// <summary>
        /// The comparison is exact and case-sensitive, so ml_true gives ML_NONE.
        /// </summary>
        public static ML_BOOL Parse_ML_BOOL(string strMlBool)
        {
            if (strMlBool == "ML_TRUE")
            {
                return Common.ML_BOOL.ML_TRUE;
            }
            else if (strMlBool == "ML_FALSE")
            {
                return Common.ML_BOOL.ML_FALSE;
            }
            else
            {
                return Common.ML_BOOL.ML_NONE;
            }
        }
    }
}
