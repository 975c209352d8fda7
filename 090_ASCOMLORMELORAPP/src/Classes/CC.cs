/*
 * Converts a colour from hue, saturation and value into 8-bit red, green and blue channels. RGB
 * and HSV are small mutable value types of three components, each with an Equals that compares all
 * three exactly. HSVToRGB works on its own copy of an HSV and builds a new RGB from it.
 */
using System;

namespace ASCOM.LORMELOR.APP.Classes
{
    class CC
    {
        // RGB Structure
        public struct RGB
        {
            private byte _r;
            private byte _g;
            private byte _b;

            public RGB(byte r, byte g, byte b)
            {
                this._r = r;
                this._g = g;
                this._b = b;
            }
            public byte R
            {
                get { return this._r; }
                set { this._r = value; }
            }

            public byte G
            {
                get { return this._g; }
                set { this._g = value; }
            }

            public byte B
            {
                get { return this._b; }
                set { this._b = value; }
            }

            public bool Equals(RGB rgb)
            {
                return (this.R == rgb.R) && (this.G == rgb.G) && (this.B == rgb.B);
            }
        }

        // HSV Structure
        public struct HSV
        {
            private double _h;
            private double _s;
            private double _v;

            public HSV(double h, double s, double v)
            {
                this._h = h;
                this._s = s;
                this._v = v;
            }
            public double H
            {
                get { return this._h; }
                set { this._h = value; }
            }

            public double S
            {
                get { return this._s; }
                set { this._s = value; }
            }

            public double V
            {
                get { return this._v; }
                set { this._v = value; }
            }

            public bool Equals(HSV hsv)
            {
                // Exact double comparison, so values that differ only by rounding, such as 0.1 +
                // 0.2 and 0.3, count as unequal.
                return (this.H == hsv.H) && (this.S == hsv.S) && (this.V == hsv.V);
            }
        }

        /// <summary>
        /// Hue is in degrees and S and V are fractions, since each channel is later multiplied by
        /// 255. hsv is a struct parameter, so rewriting H below changes only this copy.
        /// </summary>
        public static RGB HSVToRGB(HSV hsv)
        {
            double r = 0, g = 0, b = 0;
            // Zero saturation is grey: every channel takes V and hue is ignored, e.g. S = 0, V =
            // 0.5 gives (127, 127, 127).
            if (hsv.S == 0)
            {
                r = hsv.V;
                g = hsv.V;
                b = hsv.V;
            }
            else
            {
                // 360 is the same hue as 0; without this, 360 / 60 = 6 would reach the default
                // case with f = 0 and give red and blue both at V.
                if (hsv.H == 360)
                {
                    hsv.H = 0;
                }
                else
                {
                    // Splits the circle into 60-degree sectors: i below is the sector and f the
                    // position inside it.
                    hsv.H = hsv.H / 60;
                }

                int i = (int)Math.Truncate(hsv.H);
                double f = hsv.H - i;

                // p is the low level, q falls and t rises across the sector. Example H = 90, S =
                // 1, V = 1: 1.5, so i = 1, f = 0.5, p = 0, q = 0.5, t = 0.5.
                double p = hsv.V * (1 - hsv.S);
                double q = hsv.V * (1 - hsv.S * f);
                double t = hsv.V * (1 - hsv.S * (1 - f));

                // Each sector chooses which channel sits at V, which at p and which ramps; the
                // example gives r = 0.5, g = 1, b = 0.
                switch (i)
                {
                    case 0:
                        {
                            r = hsv.V;
                            g = t;
                            b = p;
                            break;
                        }
                    case 1:
                        {
                            r = q;
                            g = hsv.V;
                            b = p;
                            break;
                        }
                    case 2:
                        {
                            r = p;
                            g = hsv.V;
                            b = t;
                            break;
                        }
                    case 3:
                        {
                            r = p;
                            g = q;
                            b = hsv.V;
                            break;
                        }
                    case 4:
                        {
                            r = t;
                            g = p;
                            b = hsv.V;
                            break;
                        }
                    // Sector 5 (300 up to 360 degrees) lands here, as does any other i.
                    default:
                        {
                            r = hsv.V;
                            g = p;
                            b = q;
                            break;
                        }
                }
            }

            // Scales to 0..255 and truncates, so the example's 0.5 red becomes 127, giving (127,
            // 255, 0).
            return new RGB((byte)(r * 255), (byte)(g * 255), (byte)(b * 255));
        }
    }
}
