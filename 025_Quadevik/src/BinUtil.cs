using static ToupTek.ToupCam;
using ASCOM.Utilities;

/// <summary>
/// Supported hardware binning:
/// 1. Returns IsSupported = true if the sensor has a resolution that will support hardware binning to the requested bin value. 
/// Uses the full resoltion and the preview resolution. Divides them to determine if
/// the sensor can bin hardware.
/// 
/// Supported digital binning
/// 2. If IsSupported = false, and if the sensor has resolution evenly divisible
/// by 4, 6 or 8 return true for those values as well.
/// 
/// </summary>
internal class BinUtil
{
    // Determine if the sensor can hardware bin to the requested bin. 
    private static bool IsSupported(ModelV2 model, int bin)
    {
        uint maxw = model.res[0].width;
        uint maxh = model.res[0].height;
        // Index 0 is the full resolution, so the search covers indices 1 up to but not including
        // model.preview.
        for (uint i = 1; i < model.preview; ++i)
        {
            // Both axes must divide exactly to the same ratio, e.g. 4000x3000 over 2000x1500
            // matches bin 2. Zero sizes are skipped to avoid dividing by zero.
            if (model.res[i].width != 0 && model.res[i].height != 0 && maxw % model.res[i].width == 0 && maxh % model.res[i].height == 0
                && (maxw / model.res[i].width) == bin && (maxh / model.res[i].height) == bin)
            {
                return true;
            }
        }
        return false;
    }

    // Iterate through preview resolutions to find the maximum hardware binning value. Most sensors have either 1 or 2 found this way. 
    private static short maxHardwareBin(ModelV2 model)
    {
        short mbin = 1;
        // The search stops at the first bin level without a matching resolution, so a sensor
        // offering bin 3 but not bin 2 reports 1.
        while (IsSupported(model, mbin + 1))
        {
            ++mbin;
        }
        return mbin;
    }

    /// <summary>
    /// Hardware and digital binning.
    /// Determine the maximum bin supported. If the sensor has no hardware binning,
    /// return 2, 3 or 4 depending on whether the full resolution is evenly divisible by 4, 6 and 8. 
    /// </summary>
    /// <param name="model"></param>
    /// <returns></returns>
    public static short maxbin(ModelV2 model)
    {
        short maxBin = maxHardwareBin(model);

        if (1 == maxBin)
        {
            //
            // +2 supports 4, 6 and 8 digital binning. 
            // BinXY must be even divisible by the requested BinXY 
            //
            uint maxW = model.res[0].width;
            uint maxH = model.res[0].height;
            if (maxW % 4 == 0 && maxH % 4 == 0)
            {
                //
                // Digital bin 4.
                //
                ++maxBin;
                // Each test runs only after the one before it passes, so a size divisible by 8 but
                // not by 6 still returns 2. For example, 4800x3600 passes 4, 6 and 8 and returns
                // 4.
                if (maxW % 6 == 0 && maxH % 6 == 0)
                {
                    //
                    // Digital bin 6.
                    //
                    ++maxBin;
                    if (maxW % 8 == 0 && maxH % 8 == 0)
                    {
                        ++maxBin;
                    }
                }
            }
        }
        return maxBin;
    }

    /// <summary>
    /// Hardware binning.
    /// Set the resolution and defaultBinning based on the requested bin value 
    /// If not supported leave the resolution = 0, save the bin in defaultBinning. The
    /// sensor and OTA are configured by the requested ROI.
    /// </summary>
    /// <param name="model"></param>
    /// <param name="bin"></param>
    /// <param name="res"></param>
    /// <param name="digitalbinning"></param>
    public static void Bin2Res(ModelV2 model, short bin, out uint res, out int digitalbinning)
    {
        res = 0;
        digitalbinning = 1;

        if (1 == maxHardwareBin(model))
        {
            // Hardware binning is not supported. The resolution will be the subframe width and height (ROI) i.e. digital binning
            // which is computed when the user specifies the ROI (StartX, StartY, NumX, NumY) and fits within the limit set
            // with digital binning.
            digitalbinning = bin;
            // The bin is passed through without a range check, and res stays 0.
            return;
        }

        // Here the sensor bins in hardware, so maxbin returns the hardware maximum. Bin 1 or an
        // out-of-range bin leaves res 0, the full resolution.
        if (bin > 1 && bin <= maxbin(model))
        {
            // For example, bin 2 corresponds to the first resolution in preview resolution that is half width, half height. That res is sent to the sensor
            // to request a binning of 2.
            uint maxW = model.res[0].width;
            uint maxH = model.res[0].height;
            for (uint i = 1; i < model.preview; ++i)
            {
                if (model.res[i].width != 0 && model.res[i].height != 0 && maxW % model.res[i].width == 0 && maxH % model.res[i].height == 0
                    && (maxW / model.res[i].width) == bin && (maxH / model.res[i].height) == bin)
                {
                    // The first matching index wins, using the same test as IsSupported.
                    res = i;
                    return;
                }
            }
        }

    }

    /// <summary>
    /// Determine the bin value from the resolution, or return the digital binning if hardware binning is not supported.
    /// </summary>
    /// <param name="model"></param>
    /// <param name="res"></param>
    /// <param name="digitalbinning"></param>
    /// <returns></returns>
    public static short Res2Bin(ModelV2 model, uint res, int digitalbinning)
    {
        //
        // Supports hardware binning. OTA supports the specified bin value. 
        //
        if (1 == maxHardwareBin(model))
        {
            // Without hardware binning, res is ignored.
            return (short)digitalbinning;
        }

        if (res < model.preview)
        {
            uint maxW = model.res[0].width;
            uint maxH = model.res[0].height;
            uint w = model.res[res].width;
            uint h = model.res[res].height;
            if (w != 0 && h != 0 && maxW % w == 0 && maxH % h == 0)
            {
                // Only the width ratio is returned. Index 0 gives 1.
                return (short)(maxW / w);
            }
        }

        // An index at or beyond model.preview, or one with uneven sizes, gives -1.
        return -1;
    }
}
