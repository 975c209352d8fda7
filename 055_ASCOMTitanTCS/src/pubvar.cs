/*
 * Holds one shared static TcsInfo; init resets it through Init.
 */
namespace ASCOM.TitanTCS
{
    class pubvar
    {
        public static TcsInfo info;

        public static void init()
        {
            info.Init();
        }
    }
}
