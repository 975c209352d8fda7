// Stand-in for the camera vendor's foundation library (namespace AlliedVisionTech.UniFoundationNet): a free mode,
// as UniCamera lists, uses and grabs in it (see UniControl.cs).
namespace AlliedVisionTech.UniFoundationNet
{
    public enum enUniColorCode { UniColorMONO_08, UniColorMONO_12 }

    public class FreeMode
    {
        public uint HorizontalDecimation = 1;
        public uint VerticalDecimation = 1;
        public enUniColorCode ColorCode = enUniColorCode.UniColorMONO_08;
        public uint Width;
        public uint Height;
    }
}
