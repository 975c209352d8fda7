namespace ASCOM.ElbeRa
{
    /// <summary>
    /// The mount model as the hand controller reports it (one code byte); unknown until read.
    /// </summary>
    internal class ScopeModel
    {
        readonly int code = -1;

        internal ScopeModel() { }

        internal ScopeModel(int code)
        {
            this.code = code;
        }

        public override string ToString()
        {
            return code < 0 ? "unknown" : "model " + code;
        }
    }
}
