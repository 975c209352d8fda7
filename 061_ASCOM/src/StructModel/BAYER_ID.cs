/*
 * Lists four Bayer pattern identifiers, numbered 1 to 4.
 */
namespace StructModel
{
public enum BAYER_ID
{
    BAYER_GB     = 1,
    BAYER_GR    = 2,
    BAYER_BG=3,	
    BAYER_RG	=4
}
}
