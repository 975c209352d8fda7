/*
 * Computes a two-star alignment between catalogue ("celestial") and mount-reported ("telescope")
 * positions, with all state held in shared static fields. Each sync turns a pair of RA/Dec
 * positions into unit direction-cosine columns of LMN (celestial) and lmn (telescope). After the
 * second pair, each matrix gets a third column from the cross product, then T = lmn · LMN⁻¹ and IT
 * = T⁻¹. The put methods store a single position as V_LMN or V_lmn, and the get methods map that
 * stored vector through T or IT back to RA/Dec. After InitClass, T and IT are identity matrices,
 * so conversions pass positions through unchanged until two syncs have completed.
 */
using System;
using ASCOM.DriverEQGotoByTalleNor;
namespace ASCOM.DriverEQGotoByTalleNor
{
     public static class Taki
    {
         /// <summary>
         /// Number of sync pairs stored in the current alignment, from 0 to 2; it also gives the
         /// column (syncCount-1) that the next pair fills.
         /// </summary>
         public static int syncCount = 0;
         /// <summary>
         /// Columns are the celestial sync directions; column 2 is filled by
         /// ComputeCelestialThirdStar.
         /// </summary>
         public static Matrix LMN = new Matrix(3, 3);
         /// <summary>
         /// Columns are the telescope sync directions; column 2 is filled by
         /// ComputeTelescopeThirdStar.
         /// </summary>
         public static Matrix lmn = new Matrix(3, 3);
         public static Matrix T = new Matrix(3, 3);
         public static Matrix IT = new Matrix(3, 3);
         /// <summary>
         /// Telescope vector written by putTelescopeCoordinates and mapped through IT by
         /// FromVectorToCelestialCoordinates.
         /// </summary>
         public static Matrix V_lmn = new Matrix(3, 1);
         /// <summary>
         /// Celestial vector written by putCelestialCoordinates and mapped through T by
         /// FromVectorToTelescopeCoordinates.
         /// </summary>
         public static Matrix V_LMN = new Matrix(3, 1);
         public static double k = 1.0027379080;
         public static double to = 0;


         /// <summary>
         /// Last positions passed to the put methods, kept for ShowOutput.
         /// </summary>
         public static double crightascension;
         public static double cdeclination;
         public static double trightascension;
         public static double tdeclination;

         public static bool isTelescopeInitiated = false;
         public static bool isCelestialInitiated = false;

        
         /// <summary>
         /// Resets to an unaligned state: with identity T and IT, the get methods return the input
         /// position, subject to the clamping in FromVectorToTelescopeCoordinates.
         /// </summary>
         public static void InitClass()
         {
             to = ElberaMount.GetLst();
             T = Matrix.IdentityMatrix(3, 3);
             IT = Matrix.IdentityMatrix(3, 3);
             syncCount = 0;
         }


         public static void putCelestialCoordinates(double rightascension, double declination)
         {
             crightascension = rightascension;
             cdeclination = declination;
             FromCelestialCoordinatesToVector(rightascension, declination);
         }

         public static void getTelescopeCoordinates(out double rightascension, out double declination)
         {
             FromVectorToTelescopeCoordinates(out rightascension,out declination);
         }

         public static void putTelescopeCoordinates(double rightascension, double declination)
         {
             trightascension = rightascension;
             tdeclination = declination;
             FromTelescopeCoordinatesToVector(rightascension, declination);
         }

         public static void getCelestialCoordinates(out double rightascension, out double declination)
         {
             FromVectorToCelestialCoordinates(out rightascension, out declination);
         }


        public static void syncCoordinates(double celestial_rightascension, double celestial_declination, double telescope_rightascension, double telescope_declination)
        {
         // A call at syncCount 2 resets and starts over. A third sync therefore makes syncCount 1,
         // overwrites column 0, and leaves T and IT as identity until the next sync.
         if (syncCount <= 2)
         {
                 if (isValidCoordinate(celestial_rightascension, celestial_declination) && isValidCoordinate(telescope_rightascension, telescope_declination))
             {
                if (syncCount == 2)
                {
                    InitClass();
                }
                syncCount++;

                syncCelestialCoordinates(syncCount, celestial_rightascension, celestial_declination);
                syncTelescopeCoordinates(syncCount, telescope_rightascension, telescope_declination);

                if (syncCount == 2)
                {

                        // The order matters: both third columns must exist before LMN can be
                        // inverted, and IT is derived from the new T.
                        ComputeCelestialThirdStar();
                        ComputeTelescopeThirdStar();
                        ComputeTransformMatrix();
                        ComputeInversionTransformMatrix();
                        // Leaves V_LMN and V_lmn holding the second sync star.
                        putCelestialCoordinates(celestial_rightascension, celestial_declination);
                        putTelescopeCoordinates(telescope_rightascension, telescope_declination);
                }
            }else
            {
                 // Beeps at 750 Hz for 3000 ms when either pair is rejected; syncCount is not
                 // changed.
                 Console.Beep(750,3000);
            }
         }
        }

        /// <summary>
        /// Writes the matrices, vectors, last stored positions, both converted positions and the
        /// mount's own reading to the console.
        /// </summary>
        private static void ShowOutput()
        {
            Console.WriteLine("Telescope Matrix: {0}", LMN.ToString());
            Console.WriteLine("Celestial Matrix: {0}", lmn.ToString());
            Console.WriteLine("Transformation Matrix: {0}", T.ToString());
            Console.WriteLine("Inverse Transformation Matrix: {0}", IT.ToString());
            Console.WriteLine("Celestial Vector: {0}", V_LMN.ToString());
            Console.WriteLine("Telescope Vector: {0}", V_lmn.ToString());
            Console.WriteLine("Celestial Dec/RA: {0}/{1}", cdeclination, crightascension);
            Console.WriteLine("Telescope Dec/RA: {0}/{1}", tdeclination, trightascension);
            double rightascension, declination;
            FromVectorToTelescopeCoordinates(out rightascension, out declination);
            Console.WriteLine("Aligned Telescope Dec/RA: {0}/{1}", declination, rightascension);
            FromVectorToCelestialCoordinates(out rightascension, out declination);
            Console.WriteLine("Aligned Celestial Dec/RA: {0}/{1}", declination, rightascension);
            Console.WriteLine("Read Dec/RA: {0}/{1}", ElberaMount.getDeclinationFromMount(), ElberaMount.getRightAscensionFromMount());
        }



        public static bool isAligned()
        {
            // True from the second sync until the next sync triggers a reset.
            return syncCount==2;
        }



        public static void FromTelescopeCoordinatesToVector(double rightascension, double declination)
        {
            double fi;
            double teta;
            // The RA is converted to an hour angle, then multiplied by 15 to go from hours to
            // degrees; for example, an hour angle of 2 h gives 30°.
            fi = MathLib.Trig.DegToRad(ElberaMount.ConvRAToHA(rightascension) * 15.0);
            teta = MathLib.Trig.DegToRad(declination);
            V_lmn = CosineDirectorVector(fi, teta);
        }


        public static void FromVectorToTelescopeCoordinates(out double rightascension, out double declination)
        {
            double altura,azimute;
            Matrix temp;
            // Maps the celestial vector into the mount frame.
            temp = T * V_LMN;
            FromVectorToCoordinates(temp, out rightascension, out declination);

            // Round-trips through alt-az at the current LST so the altitude can be clamped to
            // 0–90°; a position below the horizon is raised to altitude 0.
            ElberaMount.EquatorialToAltazimutal(rightascension, declination, ElberaMount.GetLst(), out altura, out azimute);
            if (altura >= 90.0)
                altura = 90.0;
            if (altura <= 0.0)
                altura = 0.0;
            ElberaMount.AltazimutalToEquatorial(azimute, altura, ElberaMount.GetLst(), out declination, out rightascension);


            // The default declination window is -40° to 90°. Alignment 4 flips it to -90° to 40°.
            // The equatorial mount type listed below overrides both with the full -90° to 90°.
            double maxn = 90.0;
            double minn = maxn - 130.0;

            if (ElberaMount.alignment == 4)
            {
                minn = -90.0;
                maxn = minn + 130.0;
            }

            if (ElberaMount.mount_type == "Equatorial - EQ5/HEQ5/AZ-EQ6/HEQ8 ou similar")
            {
                maxn = 90.0;
                minn = -90.0;
            }

            if (declination >= maxn)
                declination = maxn;
            if (declination <= minn)
                declination = minn;

        }

        public static void FromCelestialCoordinatesToVector(double rightascension, double declination)
        {
            double fi;
            double teta;
            fi = MathLib.Trig.DegToRad(ElberaMount.ConvRAToHA(rightascension) * 15.0);
            teta = MathLib.Trig.DegToRad(declination);
            V_LMN = CosineDirectorVector(fi, teta);
        }


        public static void FromVectorToCelestialCoordinates(out double rightascension, out double declination)
        {
            Matrix temp;
            temp = IT * V_lmn;
            FromVectorToCoordinates(temp, out rightascension, out declination);
        }



        /// <summary>
        /// Builds the unit vector (cos δ cos h, cos δ sin h, sin δ); for example, h = 0 and δ = 0
        /// give (1, 0, 0).
        /// </summary>
        public static Matrix CosineDirectorVector(double fi, double teta)
        {
            Matrix vector;
            vector = new Matrix(3, 1);
            vector.mat[0, 0] = Math.Cos(teta) * Math.Cos(fi);
            vector.mat[1, 0] = Math.Cos(teta) * Math.Sin(fi);
            vector.mat[2, 0] = Math.Sin(teta);
            return vector;
        }

        public static void FromVectorToCoordinates(Matrix vector, out double rightascension, out double declination)
        {
            declination = MathLib.Trig.RadToDeg(Math.Asin(vector[2, 0]));
            // Atan only returns -90° to 90°, so 180° is added when x is negative to reach the
            // other half circle. For example, (-1, 0, 0) gives 0 + 180 = 180°, which is 12 h of
            // hour angle.
            rightascension = MathLib.Trig.RadToDeg(Math.Atan(vector[1, 0] / vector[0, 0]));
            if (vector[0, 0] < 0.0)
                rightascension = rightascension + 180.0;
            // Divides by 15 to get hours, converts the hour angle back to RA, and wraps the result
            // into 0–24 h.
            rightascension = MathLib.Trig.PutIn24Hour(ElberaMount.ConvHAToRA(rightascension / 15.0));
        }




        /// <summary>
        /// Sets the third lmn column to the normalised cross product of the two telescope sync
        /// directions, which keeps lmn invertible. The two directions must not be parallel,
        /// otherwise the cross product has zero length.
        /// </summary>
        public static void ComputeTelescopeThirdStar()
        {
            double x1, x2, y1, y2, z1, z2;

            double x, y, z, norma;
            x1 = lmn[0, 0]; y1 = lmn[1, 0]; z1 = lmn[2, 0];
            x2 = lmn[0, 1]; y2 = lmn[1, 1]; z2 = lmn[2, 1];
            // This is the reciprocal of the cross-product length, so x, y and z form a unit
            // vector.
            norma = 1.0 / (Math.Sqrt(Math.Pow((y1 * z2 - y2 * z1), 2) + Math.Pow((z1 * x2 - z2 * x1), 2) + Math.Pow((x1 * y2 - x2 * y1), 2)));
            x = norma * (y1 * z2 - y2 * z1);
            y = norma * (z1 * x2 - z2 * x1);
            z = norma * (x1 * y2 - x2 * y1);
            lmn[0, 2] = x;
            lmn[1, 2] = y;
            lmn[2, 2] = z;

        }

        /// <summary>
        /// Same construction as ComputeTelescopeThirdStar, applied to the celestial columns of LMN.
        /// </summary>
        public static void ComputeCelestialThirdStar()
        {
            double x1, x2, y1, y2, z1, z2;

            double x, y, z, norma;
            x1 = LMN[0, 0]; y1 = LMN[1, 0]; z1 = LMN[2, 0];
            x2 = LMN[0, 1]; y2 = LMN[1, 1]; z2 = LMN[2, 1];
            norma = 1.0 / (Math.Sqrt(Math.Pow((y1 * z2 - y2 * z1), 2) + Math.Pow((z1 * x2 - z2 * x1), 2) + Math.Pow((x1 * y2 - x2 * y1), 2)));
            x = norma * (y1 * z2 - y2 * z1);
            y = norma * (z1 * x2 - z2 * x1);
            z = norma * (x1 * y2 - x2 * y1);
            LMN[0, 2] = x;
            LMN[1, 2] = y;
            LMN[2, 2] = z;
        }



        public static void ComputeInversionTransformMatrix()
        {
            // Must run after ComputeTransformMatrix, because it inverts the current T.
            IT = T.Invert();
        }

        public static void ComputeTransformMatrix()
        {
            // Chosen so that T · LMN = lmn: each celestial column is carried onto its telescope
            // column.
            T = lmn * LMN.Invert();
        }

        /// <summary>
        /// The syncCount parameter picks the column, so a value of 1 fills column 0 and a value of
        /// 2 fills column 1.
        /// </summary>
        public static void syncTelescopeCoordinates(int syncCount, double telescope_rightascension, double telescope_declination)
        {
            double fi;
            double teta;
            fi = MathLib.Trig.DegToRad(ElberaMount.ConvRAToHA(telescope_rightascension) * 15.0);
            teta = MathLib.Trig.DegToRad(telescope_declination);
            lmn.mat[0, syncCount-1] = Math.Cos(teta) * Math.Cos(fi);
            lmn.mat[1, syncCount-1] = Math.Cos(teta) * Math.Sin(fi);
            lmn.mat[2, syncCount-1] = Math.Sin(teta);
        }


        /// <summary>
        /// Fills the same column of LMN that syncTelescopeCoordinates fills in lmn, which keeps
        /// each pair in matching columns.
        /// </summary>
        public static void syncCelestialCoordinates(int syncCount, double celestial_rightascension, double celestial_declination)
        {
            double fi;
            double teta;
            fi = MathLib.Trig.DegToRad(ElberaMount.ConvRAToHA(celestial_rightascension) * 15.0);
            teta = MathLib.Trig.DegToRad(celestial_declination);
            LMN.mat[0, syncCount-1] = Math.Cos(teta) * Math.Cos(fi);
            LMN.mat[1, syncCount-1] = Math.Cos(teta) * Math.Sin(fi);
            LMN.mat[2, syncCount-1] = Math.Sin(teta);
        }




        public static bool isValidCoordinate(double rightascension, double declination)
        {
            return true;
        }

        internal static bool isCoordinatesInitiated()
        {
            // Returns true only when both flags are set.
            return (isTelescopeInitiated && isCelestialInitiated);
        }

        internal static bool firstSync()
        {
            // True when the next sync will fill column 0, either from a fresh start or after the
            // reset that follows a completed alignment.
            return (syncCount == 0 || isAligned());
        }
    }
}
