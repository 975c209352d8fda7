namespace ASCOM.VELVETOR.StructModel
{
    /// <summary>
    /// What the camera library's functions return.
    /// </summary>
    public enum NORRETIAResult : uint
    {
        NORRETIA_SUCCESS = 0,
        NORRETIA_ERROR = 0xFFFFFFFF
    }

    /// <summary>
    /// How the camera delivers frames: the setup dialog asks for single frames.
    /// </summary>
    public enum STREAM_MODE
    {
        SINGLE_FRAME_MODE = 0
    }
}
