namespace ASCOM.Pelvedex
{
    /// <summary>The Bayer offsets that BayerOffsetX and BayerOffsetY report: Gb is 0, Gr is 1.</summary>
    internal enum BayerOffset : short
    {
        Gb = 0,
        Gr = 1
    }
}
