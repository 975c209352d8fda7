/*
 * Wraps one comma-free text token of a command or reply and converts it between string, int,
 * double and enum values, always formatting and parsing with the invariant culture. The
 * constructors and implicit conversions let callers pass raw values wherever an Argument is
 * expected. IsType and ToType let a caller check a token against a requested type before
 * converting it, and TypeMatch applies that check to a whole argument list by position.
 */
using System;
using System.Globalization;
using System.Linq;


namespace ASCOM.SynScanMobile
{
    internal struct Argument
    {
        /// <summary>
        /// Commas are rejected at construction because packed commands and replies use the comma to
        /// separate fields.
        /// </summary>
        readonly string Str;

        public Argument( string s )
        {
            if (s.Contains( ',' ))
                throw new ArgumentException();
            Str = s;
        }

        public Argument( int i )
            => Str = i.ToString( CultureInfo.InvariantCulture );

        /// <summary>
        /// The "g" format with the invariant culture always uses '.' as the decimal separator, so
        /// 2.5 becomes "2.5" on any machine locale.
        /// </summary>
        public Argument( double d )
            => Str = d.ToString( "g", CultureInfo.InvariantCulture );

        public static implicit operator Argument( string s )
            => new Argument( s );

        public static implicit operator Argument( int i )
            => new Argument( i );

        public static implicit operator Argument( double d )
            => new Argument( d );

        public bool IsType( Type type )
        {
            if (type == typeof( string ))
                return IsString();
            if (type == typeof( int ))
                return IsInteger();
            if (type == typeof( double ))
                return IsDouble();
            // An enum match needs both an integer token and a defined member, so "7" fails for an
            // enum that has no member with value 7.
            if (type.IsEnum)
                return IsInteger() && Enum.IsDefined( type, ToInteger() );
            return false;
        }

        /// <summary>
        /// Every token is readable as text, so the string check always passes.
        /// </summary>
        public bool IsString()
            => true;

        public bool IsInteger()
        {
            int parsed;
            return Int32.TryParse( Str, NumberStyles.Integer, CultureInfo.InvariantCulture, out parsed );
        }

        public bool IsDouble()
        {
            double parsed;
            return Double.TryParse( Str, NumberStyles.Float, CultureInfo.InvariantCulture, out parsed );
        }

        public bool IsEnum<TEnum>()
            where TEnum : struct, IConvertible
        {
            if (!typeof( TEnum ).IsEnum)
                throw new ArgumentException( "" );
            if (!IsInteger())
                return false;
            return Enum.IsDefined( typeof(TEnum), ToInteger() );
        }

        /// <summary>
        /// Uses the same type cases as IsType, so check with IsType first: the Parse calls throw on
        /// text that does not parse, and an unsupported type throws FormatException.
        /// </summary>
        public object ToType( Type type )
        {
            if (type == typeof( string ))
                return this.ToString();
            if (type == typeof( int ))
                return this.ToInteger();
            if (type == typeof( double ))
                return this.ToDouble();
            if (type.IsEnum)
                return Enum.ToObject( type, this.ToInteger() );
            throw new FormatException();
        }

        public override string ToString()
            => Str;

        public int ToInteger()
            => Int32.Parse( Str, NumberStyles.Integer, CultureInfo.InvariantCulture );

        public double ToDouble()
            => Double.Parse( Str, NumberStyles.Float, CultureInfo.InvariantCulture );

        public TEnum ToEnum<TEnum>()
            where TEnum : struct, IConvertible
            => (TEnum)Enum.ToObject( typeof( TEnum ), ToInteger() );
    }

    internal static class ArgumentsExt
    {
        /// <summary>
        /// The counts must match exactly, and then each argument is checked against the type at the
        /// same position. For example, ["5","x"] matches (int, string) but not (int, int).
        /// </summary>
        public static bool TypeMatch( this Argument[] args, params Type[] types )
        {
            if (args.Length != types.Length)
                return false;
            return args.Zip( types, (a, t) => a.IsType( t ) ).All( i => i );
        }
    }
}
