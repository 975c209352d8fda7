/*
 * Holds two camera count values, X and Y, as plain settable properties.
 */
namespace ASCOM.LORMELOR.APP.Classes
{
    class ImageArray
    {
        public int cameraNumX { get; set; }
        public int cameraNumY { get; set; }
    }
}
