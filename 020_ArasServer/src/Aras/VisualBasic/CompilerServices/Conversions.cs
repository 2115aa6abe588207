/*
 * Static pass-through wrappers that forward each call except ChrW to the same-named member of
 * Microsoft.VisualBasic.CompilerServices.Conversions. Code that imports this namespace, as the
 * server classes below do, gets Visual Basic conversion rules by writing Conversions.X. Each
 * forwarding member carries a suppression of ArasRule6, so the analysis rule is silenced here
 * rather than at every call site. ChrW is written out locally and has neither a VB call nor a
 * suppression. The class keeps no state, so calls can come in any order.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;

namespace Aras.VisualBasic.CompilerServices
{
    internal sealed class Conversions
	{
        /// <summary>
        /// SuppressMessageAttribute is conditional on the CODE_ANALYSIS symbol and has no effect on
        /// the conversion at run time. Under VB rules the string form accepts True or False in any
        /// letter case. Other text is parsed as a number, where zero gives false and any other
        /// value gives true, so "-1" gives true. Text that is neither throws InvalidCastException.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static bool ToBoolean(string Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToBoolean(Value);
        }

        /// <summary>
        /// A null object converts to false, a boxed string takes the string path above, and a boxed
        /// number is true when it is nonzero.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static bool ToBoolean(object Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToBoolean(Value);
        }

        /// <summary>
        /// VB rounds fractional text to the nearest even integer before the range check, so "2.5"
        /// gives 2 and "3.5" gives 4. Input such as "256" or "-1" throws OverflowException.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static byte ToByte(string Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToByte(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static byte ToByte(object Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToByte(Value);
        }

        /// <summary>
        /// The accepted range is -128 to 127, so "128" throws OverflowException.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static sbyte ToSByte(string Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToSByte(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static sbyte ToSByte(object Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToSByte(Value);
        }

        /// <summary>
        /// The range is -32768 to 32767, and hexadecimal text such as "&amp;H10" is accepted and
        /// gives 16.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static short ToShort(string Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToShort(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static short ToShort(object Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToShort(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static ushort ToUShort(string Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToUShort(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static ushort ToUShort(object Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToUShort(Value);
        }

        /// <summary>
        /// As in the other integer conversions, a fraction is rounded rather than cut off.
        /// ToInteger("2.7") gives 3 where a C# cast of 2.7 gives 2, and "2.5" rounds to the even
        /// value 2.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static int ToInteger(string Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToInteger(Value);
        }

        /// <summary>
        /// A null object gives 0 rather than throwing.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static int ToInteger(object Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToInteger(Value);
        }

        /// <summary>
        /// Negative input such as "-1" throws OverflowException instead of wrapping to 4294967295
        /// as an unchecked C# cast would.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static uint ToUInteger(string Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToUInteger(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static uint ToUInteger(object Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToUInteger(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static long ToLong(string Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToLong(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static long ToLong(object Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToLong(Value);
        }

        /// <summary>
        /// The range is 0 to 18446744073709551615, and any negative value throws OverflowException.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static ulong ToULong(string Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToULong(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static ulong ToULong(object Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToULong(Value);
        }

        /// <summary>
        /// VB maps True to -1, not 1, so ToDecimal(true) is -1 and ToDecimal(false) is 0. Code that
        /// sums these results has to allow for the sign.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static decimal ToDecimal(bool Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToDecimal(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static decimal ToDecimal(string Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToDecimal(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static decimal ToDecimal(object Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToDecimal(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static float ToSingle(string Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToSingle(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static float ToSingle(object Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToSingle(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static double ToDouble(string Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static double ToDouble(object Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(Value);
        }

        /// <summary>
        /// Text is read with the current culture's date patterns, so one string can give different
        /// days on servers with different cultures. Unreadable text throws InvalidCastException.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static System.DateTime ToDate(string Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToDate(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static System.DateTime ToDate(object Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToDate(Value);
        }

        /// <summary>
        /// Only the first character is kept, so "abc" gives 'a'.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static char ToChar(string Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToChar(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static char ToChar(object Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToChar(Value);
        }

        /// <summary>
        /// A null string yields an empty array rather than throwing.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static char[] ToCharArrayRankOne(string Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToCharArrayRankOne(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static char[] ToCharArrayRankOne(object Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToCharArrayRankOne(Value);
        }

        /// <summary>
        /// The result is "True" or "False" with a leading capital, which ToBoolean(string) reads
        /// back.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static string ToString(bool Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static string ToString(byte Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static string ToString(char Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static string FromCharArray(char[] Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.FromCharArray(Value);
        }

        /// <summary>
        /// The character is repeated Count times, so ('x', 3) gives "xxx".
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static string FromCharAndCount(char Value, int Count)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.FromCharAndCount(Value, Count);
        }

        /// <summary>
        /// Length characters are taken starting at StartIndex, so ['a','b','c','d'] with 1 and 2
        /// gives "bc".
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static string FromCharArraySubset(char[] Value, int StartIndex, int Length)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.FromCharArraySubset(Value, StartIndex, Length);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static string ToString(short Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static string ToString(int Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static string ToString(uint Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static string ToString(long Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static string ToString(ulong Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static string ToString(float Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static string ToString(double Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Value);
        }

        /// <summary>
        /// The NumberFormatInfo overloads use the supplied separators instead of the current
        /// culture's. Passing NumberFormatInfo.InvariantInfo writes a period as the decimal point.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static string ToString(float Value, System.Globalization.NumberFormatInfo NumberFormat)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Value, NumberFormat);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static string ToString(double Value, System.Globalization.NumberFormatInfo NumberFormat)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Value, NumberFormat);
        }

        /// <summary>
        /// VB leaves out the time when it is exactly midnight, and leaves out the date when the
        /// date part equals that of DateTime.MinValue. The shape of the output therefore depends on
        /// the value.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static string ToString(System.DateTime Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static string ToString(decimal Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Value);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static string ToString(decimal Value, System.Globalization.NumberFormatInfo NumberFormat)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Value, NumberFormat);
        }

        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static string ToString(object Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Value);
        }

        /// <summary>
        /// A null object yields default(T), for example 0 when T is int. Other values go through VB
        /// conversion to T.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
        public static T ToGenericParameter<T>(object Value)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToGenericParameter<T>(Value);
        }

        /// <summary>
        /// VB conversion rules are applied to a target type chosen at run time instead of at
        /// compile time.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule6:DoNotUseVBConversions")]
		public static object ChangeType(object Expression, System.Type TargetType)
        {
            return Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(Expression, TargetType);
        }

        /// <summary>
        /// Both the signed and the unsigned 16-bit code ranges are accepted and then masked to the
        /// low 16 bits. So 65 gives 'A', and -1 gives the same character as 65535, because any two
        /// accepted codes 65536 apart map to one character.
        /// </summary>
        public static char ChrW(int CharCode)
        {
            // Codes such as 65536 or -32769 are rejected here, before any masking.
            if (CharCode < (-32768) || CharCode > 65535)
            {
                throw new System.ArgumentException("Argument_RangeTwoBytes, CharCode");
            }
            // After the mask the value lies in 0 to 65535, so Convert.ToChar(int) receives a value
            // inside the char range.
            return Convert.ToChar((Int32)(CharCode & 0xffff));
        }
    }
}
