/*
 * Declares the control contract for a LORMELOR device, together with the dithering parameters and
 * key codes it uses.
 */
namespace ASCOM.LORMELOR.APP.Interfaces
{

    #region Dithparams

    public struct Dithparams
    {
        public Ditheringstate enable;
        public float diameter;
        public int period;
    }

    #endregion

    #region Ditheringstate

    public enum Ditheringstate
    {
        Enabled,
        Disabled,
        Active
    }

    #endregion

    #region Keys

    public enum Keys
    {
        ESC,
        SET,
        LEFT,
        RIGHT,
        UP,
        DOWN,
        LONGESC
    }

    #endregion

    #region  ILormelor
    
    interface ILormelor
    {
        void Connect();
        void Disconnect();
        void Dither();
        void AgStart();
        void AgStop();
        void ReadDisplay();
        void ReadLeds();
        /// <summary>
        /// KeyUp defaults to false, so a call that passes only a key sends it with KeyUp false.
        /// </summary>
        void SendKey(Keys Key, bool KeyUp = false);
    }
    #endregion
}
