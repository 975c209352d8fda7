/*
 * Typed accessors for two bitmaps. Each looks up its name through ResourceManager for
 * resourceCulture and casts the result to Bitmap.
 */
namespace ASCOM.ArcoEsatto.Properties {
    
    // The images that MultiTab shows besides 007's ASCOM logo (Resources.resx: blank placeholders).
    internal partial class Resources {
        
        internal static System.Drawing.Bitmap logo {
            get {
                // GetObject gives null for a name it lacks, and the cast passes that null on.
                object obj = ResourceManager.GetObject("logo", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap baseline_refresh_black_36dp {
            get {
                object obj = ResourceManager.GetObject("baseline_refresh_black_36dp", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
    }
}
