namespace ASCOM.Hub.Properties {
    
    
    /// <summary>
    ///   The strongly-typed resources of the setup dialog (Resources.resx): the ASCOM logo and the images of the
    ///   setup and connect buttons (off, orange, green).
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new global::System.Resources.ResourceManager("ASCOM.Hub.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }        
        internal static System.Drawing.Bitmap ASCOM {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("ASCOM")));
            }
        }
        
        internal static System.Drawing.Bitmap settings_off {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("settings_off")));
            }
        }
        
        internal static System.Drawing.Bitmap settings_o {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("settings_o")));
            }
        }
        
        internal static System.Drawing.Bitmap settings_g {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("settings_g")));
            }
        }
        
        internal static System.Drawing.Bitmap connect_off {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("connect_off")));
            }
        }
        
        internal static System.Drawing.Bitmap connect_o {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("connect_o")));
            }
        }
        
        internal static System.Drawing.Bitmap connect_g {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("connect_g")));
            }
        }
    }
}
