using nom.tam.util;

namespace nom.tam.fits
{
    /// <summary>
    /// Provides the definition of an element of the FITS structure that can be read
    /// later or rewritten after the use changes its contents.
    /// </summary>
    public interface FitsElement
    {
        /// <summary>
        /// An offset into the input file where the element was read. If the element was 
        /// created in memory this will return -1.
        /// </summary>
        long FileOffset { get; }

        /// <summary>
        /// The amount of data actually read (as opposed to the logical size as might
        /// be indicated in an associated FITS header).
        /// </summary>
        long Size { get; }

        /// <summary>
        /// Indicates whether the element can be rewritten easily.
        /// </summary>
        bool Rewriteable { get; }

        /// <summary>
        /// Read the element.  This assumes that the input stream has
        /// been positioned at the start of the element.
        /// </summary>
        /// <param name="in_Renamed">the input data stream.</param>
        void Read(ArrayDataIO in_Renamed);

        /// <summary>
        /// Rewrite the element.  Note that the user must have first read
        /// in the data.  Further the user is responsible for adjusting
        /// lengthy headers as well as the data.
        /// </summary>
        /// <param name="out_Renamed">the output data stream.</param>
        void Write(ArrayDataIO out_Renamed);

        /// <summary>
        /// Rewrite the element in a new position, presumably because the amount
        /// of space required by the header has changed.
        /// </summary>
        void Rewrite();
    }
}
