/*
 * Maps camera binning factors to the model's resolution table and back, and rounds image sizes. A
 * factor counts as hardware-supported when some resolution after index 0 and below model.preview
 * divides the full resolution exactly by that factor in both axes. When no factor above 1 passes,
 * Bin2Res and Res2Bin carry the factor as digital binning instead of a resolution index.
 */
using System;
using static ToupTek.ToupCam;

class BinUtil
{
    public static int Binning(int val, int bin)
    {
        // Dividing and then dropping an odd result keeps the size even: 1003 with bin 2 gives 501,
        // then 500.
        val /= bin;
        if ((val & 1) != 0)
            --val;
        return val;
    }

    public static int Round24(int val)
    {
        // Integer division floors to a multiple of 24, so 100 becomes 96.
        val /= 24;
        val *= 24;
        return val;
    }

    private static bool IsHardwareSupported(ModelV2 model, int bin)
    {
        uint wwidth = model.res[0].width;
        uint wheight = model.res[0].height;
        // Index 0 is the full-size reference, so the search starts at 1.
        for (uint res_idx = 1; res_idx < model.preview; ++res_idx)
        {
            uint width = model.res[res_idx].width;
            uint height = model.res[res_idx].height;
            if (width > 0 && height > 0)
            {
                if ((wwidth % width == 0) && (wheight % height == 0) && ((wwidth / width) == bin) && ((wheight / height) == bin))
                    return true;
            }
        }
        return false;
    }

    public static Int16 maxHardwareBin(ModelV2 model)
    {
        Int16 maxBin = 1;
        // Counting stops at the first unsupported factor, so a model with bins 2 and 4 but not 3
        // reports 2.
        while (IsHardwareSupported(model, maxBin + 1))
            ++maxBin;
        return maxBin;
    }

    public static Int16 maxbin(ModelV2 model)
    {
        Int16 maxBin = maxHardwareBin(model);
        if (1 == maxBin) //soft bin
            maxBin = 4;
        return maxBin;
    }

    //* hardware binning, Transformation between resolution index and bin(res 0 corresponding to bin1, res 1 corresponding to bin2 .....)
    public static void Bin2Res(ModelV2 model, Int16 bin, out uint res, out int digitalbinning)
    {
        res = 0;
        digitalbinning = 1; //1 - disable digital binning
        // Without hardware binning, res stays 0 and the requested bin passes through as digital
        // binning.
        if (1 == maxHardwareBin(model))
        {
            digitalbinning = bin;
            return;
        }

        // Bin 1, an out-of-range bin or a bin with no match all leave res 0 and digital binning
        // off.
        if (bin > 1 && bin <= maxbin(model))
        {
            uint wwidth = model.res[0].width;
            uint wheight = model.res[0].height;

            for (uint res_idx = 1; res_idx < model.preview; ++res_idx)
            {
                uint width = model.res[res_idx].width;
                uint height = model.res[res_idx].height;
                if (width > 0 && height > 0)
                {
                    if ((wwidth % width == 0) && (wheight % height == 0) && ((wwidth / width) == bin) && ((wheight / height) == bin))
                    {
                        res = res_idx;
                        return;
                    }
                }
            }
        }
    }

    public static Int16 Res2Bin(ModelV2 model, uint res, int digitalbinning)
    {
        if (1 == maxHardwareBin(model))
            return (Int16)(digitalbinning);
        if (res < model.preview)
        {
            uint wwidth = model.res[0].width;
            uint wheight = model.res[0].height;
            uint width = model.res[res].width;
            uint height = model.res[res].height;
            if (width > 0 && height > 0)
            {
                // Only the width ratio is returned; the height just has to divide evenly.
                if ((wwidth % width == 0) && (wheight % height == 0))
                    return (Int16)(wwidth / width);
            }
        }
        return -1; //error
    }
}
