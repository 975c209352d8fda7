// Stand-in for CSharpFITS's nom.tam.util.ArrayDataIO, the data stream that a FITS element is read from and written
// to. 090's FitsElement interface names it as a parameter type; nothing that builds calls a member of it.
namespace nom.tam.util
{
    public interface ArrayDataIO
    {
    }
}
