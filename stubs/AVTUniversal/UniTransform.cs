// Stand-in for the camera vendor's transform library (namespace AlliedVisionTech.UniTransformNet): the transport
// format of a grabbed frame. UniCamera.GrabNativeImageEx writes samples wider than a byte aligned left.
namespace AlliedVisionTech.UniTransformNet
{
    public enum enUniAlignment { UniAlignmentLeft }

    public class UniTransportFormatInfo
    {
        public enUniAlignment Alignment;
    }
}
