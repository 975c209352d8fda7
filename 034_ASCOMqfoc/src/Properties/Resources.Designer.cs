namespace ASCOM.qfoc.Properties {
    
    
    /// <summary>
    ///   The strongly-typed resources of the setup dialog (Resources.resx): the ASCOM logo, the dialog's background
    ///   and the images of the jog buttons (plain, gray, orange).
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new global::System.Resources.ResourceManager("ASCOM.qfoc.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }
        
        internal static System.Drawing.Bitmap ASCOM {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("ASCOM")));
            }
        }
        
        internal static System.Drawing.Bitmap bg_header {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("bg_header")));
            }
        }
        
        internal static System.Drawing.Bitmap bg_l {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("bg_l")));
            }
        }
        
        internal static System.Drawing.Bitmap bg_r {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("bg_r")));
            }
        }
        
        internal static System.Drawing.Bitmap bg_l_gray {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("bg_l_gray")));
            }
        }
        
        internal static System.Drawing.Bitmap bg_l_orange {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("bg_l_orange")));
            }
        }
        
        internal static System.Drawing.Bitmap bg_r_gray {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("bg_r_gray")));
            }
        }
        
        internal static System.Drawing.Bitmap bg_r_orange {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("bg_r_orange")));
            }
        }
    }
}
