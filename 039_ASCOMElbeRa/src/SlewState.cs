namespace ASCOM.ElbeRa
{
    /// <summary>   
    /// Slewing state enum 
    /// </summary> 
    enum SlewState
    {
        /// <summary>
        /// Any value other than noSlew means the mount is still moving or settling.
        /// </summary>
        noSlew = 0,
        settling = 1,
        slewing = 2,
        moveAxis = 3
    };
}
