/// <summary>
/// Converts between a camera binning factor and a pair of preview resolution index and digital
/// binning factor, using the resolution table of Toupcam.ModelV2, where entry 0 is full size. A
/// hardware bin n counts as supported when some entry from 1 up to preview-1 divides the full width
/// and height evenly, each by exactly n. Bin2Res and Res2Bin both call maxHardwareBin first, and
/// they fall back to pure digital binning when no hardware bin above 1 exists.
/// </summary>
internal static class BinUtil
{
    /// <summary>
    /// Integer-divides and then forces the result even by dropping an odd last bit, e.g. 1000 with
    /// bin 3 gives 333 and then 332.
    /// </summary>
    public static int Binning(int val, int bin)
    {
        val /= bin;
        if ((val & 1) != 0)
            --val;
        return val;
    }

    /// <summary>
    /// Truncates down to a multiple of 24, e.g. 100 gives 4 and then 96.
    /// </summary>
    public static int Round24(int val)
    {
        val /= 24;
        val *= 24;
        return val;
    }

    private static bool IsHardwareSupported(Toupcam.ModelV2 model, int bin)
    {
        uint width = model.res[0].width;
        uint height = model.res[0].height;
        for (uint i = 1; i < model.preview; ++i)
        {
            uint resw = model.res[i].width;
            uint resh = model.res[i].height;
            if (resw > 0 && resh > 0 && (width % resw) == 0 && (height % resh) == 0 && (width / resw) == bin && (height / resh) == bin)
                return true;
        }
        return false;
    }

    /// <summary>
    /// Counts up from 2 and stops at the first unsupported factor, so a model with bins 2 and 4 but
    /// not 3 reports 2.
    /// </summary>
    public static short maxHardwareBin(Toupcam.ModelV2 model)
    {
        short bin = 1;
        while (IsHardwareSupported(model, bin + 1))
        {
            ++bin;
        }
        return bin;
    }
    
    /// <summary>
    /// A model with no hardware binning still reports 4, which is reached digitally.
    /// </summary>
    public static short maxbin(Toupcam.ModelV2 model)
    {
        short bin = maxHardwareBin(model);
        if (1 == bin)
            bin = 4;
        return bin;
    }

    // bin -> res + digitalbinning
    public static void Bin2Res(Toupcam.ModelV2 model, short bin, out uint res, out int digitalbinning)
    {
        res = 0;
        digitalbinning = 1;
        if (1 == maxHardwareBin(model))
        {
            digitalbinning = bin;
            return;
        }

        // A bin outside 2..maxbin, or one that matches no entry, keeps res 0 (full size) with
        // digitalbinning 1.
        if (bin > 1 && bin <= maxbin(model))
        {
            uint width = model.res[0].width;
            uint height = model.res[0].height;
            for (uint i = 1; i < model.preview; ++i) // [0] is full size
            {
                uint resw = model.res[i].width;
                uint resh = model.res[i].height;
                if (resw > 0 && resh > 0 && (width % resw) == 0 && (height % resh) == 0 && (width / resw) == bin && (height / resh) == bin)
                {
                    res = i;
                    break;
                }
            }
        }
    }

    public static short Res2Bin(Toupcam.ModelV2 model, uint res, int digitalbinning)
    {
        if (1 == maxHardwareBin(model))
            return (short)digitalbinning;

        if (res < model.preview)
        {
            uint width = model.res[0].width;
            uint height = model.res[0].height;
            uint resw = model.res[res].width;
            uint resh = model.res[res].height;
            if (resw > 0 && resh > 0 && (width % resw) == 0 && (height % resh) == 0)
                return (short)(width / resw);
        }
        // Only the width ratio is returned; the height ratio is checked for even division only.
        return -1;  // should not be here
    }
}
