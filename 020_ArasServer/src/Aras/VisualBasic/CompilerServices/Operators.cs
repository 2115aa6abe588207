/*
 * Static pass-through wrappers that forward each call to the same-named member of
 * Microsoft.VisualBasic.CompilerServices.Operators. They give importing code VB late-bound
 * operator semantics on object operands: comparison, arithmetic, bitwise, shift, Like and
 * concatenation. Every member carries a suppression of ArasRule5, and the class holds no state.
 */
using System.Diagnostics.CodeAnalysis;

namespace Aras.VisualBasic.CompilerServices
{
    internal sealed class Operators
	{
        /// <summary>
        /// Compare* members return the result boxed as object, while the matching
        /// ConditionalCompare* members return bool for direct use in a condition. With TextCompare
        /// true, strings compare case-insensitively by culture, so "abc" equals "ABC". With false,
        /// character codes decide, so "B" sorts before "a" because 66 is below 97.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object CompareObjectEqual(object Left, object Right, bool TextCompare)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.CompareObjectEqual(Left, Right, TextCompare);
        }

        /// <summary>
        /// A null operand stands for the default of the other operand's type, so comparing null
        /// with 0 gives true.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static bool ConditionalCompareObjectEqual(object Left, object Right, bool TextCompare)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.ConditionalCompareObjectEqual(Left, Right, TextCompare);
        }

        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object CompareObjectNotEqual(object Left, object Right, bool TextCompare)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.CompareObjectNotEqual(Left, Right, TextCompare);
        }

        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static bool ConditionalCompareObjectNotEqual(object Left, object Right, bool TextCompare)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.ConditionalCompareObjectNotEqual(Left, Right, TextCompare);
        }

        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object CompareObjectLess(object Left, object Right, bool TextCompare)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.CompareObjectLess(Left, Right, TextCompare);
        }

        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static bool ConditionalCompareObjectLess(object Left, object Right, bool TextCompare)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.ConditionalCompareObjectLess(Left, Right, TextCompare);
        }

        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object CompareObjectLessEqual(object Left, object Right, bool TextCompare)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.CompareObjectLessEqual(Left, Right, TextCompare);
        }

        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static bool ConditionalCompareObjectLessEqual(object Left, object Right, bool TextCompare)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.ConditionalCompareObjectLessEqual(Left, Right, TextCompare);
        }

        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object CompareObjectGreaterEqual(object Left, object Right, bool TextCompare)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.CompareObjectGreaterEqual(Left, Right, TextCompare);
        }

        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static bool ConditionalCompareObjectGreaterEqual(object Left, object Right, bool TextCompare)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.ConditionalCompareObjectGreaterEqual(Left, Right, TextCompare);
        }

        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object CompareObjectGreater(object Left, object Right, bool TextCompare)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.CompareObjectGreater(Left, Right, TextCompare);
        }

        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static bool ConditionalCompareObjectGreater(object Left, object Right, bool TextCompare)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.ConditionalCompareObjectGreater(Left, Right, TextCompare);
        }

        /// <summary>
        /// The result is negative, zero or positive for less, equal or greater, under the same
        /// TextCompare rule.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static int CompareObject(object Left, object Right, bool TextCompare)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.CompareObject(Left, Right, TextCompare);
        }

        /// <summary>
        /// A null string is treated as having no characters, so it compares equal to a zero-length
        /// string.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static int CompareString(string Left, string Right, bool TextCompare)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.CompareString(Left, Right, TextCompare);
        }

        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object PlusObject(object Operand)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.PlusObject(Operand);
        }

        /// <summary>
        /// A numeric string is converted to Double first, so NegateObject("5") gives -5.0.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object NegateObject(object Operand)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.NegateObject(Operand);
        }

        /// <summary>
        /// Not works bit by bit on integers and logically on Boolean: NotObject(0) gives -1 and
        /// NotObject(true) gives false.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object NotObject(object Operand)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.NotObject(Operand);
        }

        /// <summary>
        /// These are VB's non-short-circuit And, Or and Xor, and both operands are already
        /// evaluated as arguments. On integers they work bit by bit: 12 and 10 give 8 for And, 14
        /// for Or and 6 for Xor.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object AndObject(object Left, object Right)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.AndObject(Left, Right);
        }

        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object OrObject(object Left, object Right)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.OrObject(Left, Right);
        }

        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object XorObject(object Left, object Right)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.XorObject(Left, Right);
        }

        /// <summary>
        /// With a numeric string and a number, + converts the string to Double and adds, so
        /// AddObject("1", 2) gives 3.0. Two strings are joined, so AddObject("1", "2") gives "12".
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object AddObject(object Left, object Right)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.AddObject(Left, Right);
        }

        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object SubtractObject(object Left, object Right)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.SubtractObject(Left, Right);
        }

        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object MultiplyObject(object Left, object Right)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.MultiplyObject(Left, Right);
        }

        /// <summary>
        /// / yields a non-integer type even for integer operands, so DivideObject(7, 2) gives 3.5
        /// while IntDivideObject(7, 2) gives 3.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object DivideObject(object Left, object Right)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.DivideObject(Left, Right);
        }

        /// <summary>
        /// ^ is computed in Double, so ExponentObject(2, 10) gives 1024.0.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object ExponentObject(object Left, object Right)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.ExponentObject(Left, Right);
        }

        /// <summary>
        /// The remainder takes the sign of the left operand: ModObject(7, 2) gives 1 and
        /// ModObject(-7, 2) gives -1.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object ModObject(object Left, object Right)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.ModObject(Left, Right);
        }

        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object IntDivideObject(object Left, object Right)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.IntDivideObject(Left, Right);
        }

        /// <summary>
        /// The shift count is masked to the operand's bit width. LeftShiftObject(1, 3) gives 8, and
        /// shifting an Integer 1 left by 33 acts as a shift by 1 and gives 2.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object LeftShiftObject(object Operand, object Amount)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.LeftShiftObject(Operand, Amount);
        }

        /// <summary>
        /// Right shift of a signed value keeps the sign, so -8 shifted right by 1 gives -4.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object RightShiftObject(object Operand, object Amount)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.RightShiftObject(Operand, Amount);
        }

        /// <summary>
        /// VB Like matching uses ? for one character, * for any run, # for one digit and [ ] for a
        /// character set, so "abc1" matches "a*#". CompareMethod.Text ignores case and
        /// CompareMethod.Binary does not.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object LikeObject(object Source, object Pattern, Microsoft.VisualBasic.CompareMethod CompareOption)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.LikeObject(Source, Pattern, CompareOption);
        }

        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static bool LikeString(string Source, string Pattern, Microsoft.VisualBasic.CompareMethod CompareOption)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.LikeString(Source, Pattern, CompareOption);
        }

        /// <summary>
        /// &amp; turns both operands into strings before joining, so ConcatenateObject(1, 2) gives
        /// "12" and never 3.
        /// </summary>
        [SuppressMessage("Aras.Rules", "ArasRule5:DoNotUseVBOperators")]
        public static object ConcatenateObject(object Left, object Right)
        {
            return Microsoft.VisualBasic.CompilerServices.Operators.ConcatenateObject(Left, Right);
        }
    }
}
