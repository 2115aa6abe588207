/*
 * Turns a stored connection password into plain text. A value that starts with the "###1#" prefix
 * has the prefix removed and is decoded by XOR against a fixed key string. Any other value is
 * returned unchanged. The XML overload reads the pwd attribute and passes it to the string
 * overload, which calls the private XOR routine in decode mode.
 */
namespace Aras.Server.Core
{
    using System;
    using System.Resources;
    using System.Security.Cryptography;
    using System.Security.Principal;
    using System.Xml;
	using Microsoft.VisualBasic;
	using Aras.VisualBasic.CompilerServices;

    internal sealed class DBUTIL1
    {
        private DBUTIL1()
        {
            
        }

        /// <summary>
        /// Walks Pass one character at a time, wrapping with the modulo; Mid is 1-based, hence
        /// passIndex + 1. Encode mode XORs each character code with the key character and joins the
        /// decimal results with ":". Decode mode splits on ":" and XORs each number back into a
        /// character. Example with Pass "xy": "AB" encodes to "57:59" (65^120 and 66^121), and
        /// "57:59" decodes back to "AB".
        /// </summary>
        private static string VignereXOR(string str, string Pass, bool flag)
        {
            int charIndex;
            int passIndex = 0;
            string result = "";
            string[] codes;
            if (flag)
            {
                for (charIndex = 1; charIndex <= Strings.Len(str); charIndex++)
                {
                    if (Operators.CompareString(result, "", false) != 0)
                    {
                        result = result + ":";
                    }
                    result = result + Conversions.ToString(Strings.AscW(Strings.Mid(str, charIndex, 1)) ^ Strings.AscW(Strings.Mid(Pass, passIndex + 1, 1)));
                    passIndex = (passIndex + 1) % Strings.Len(Pass);
                }
            }
            else
            {
                codes = Strings.Split(str, ":", -1, CompareMethod.Binary);
                for (charIndex = 0; charIndex <= Information.UBound(codes, 1); charIndex++)
                {
                    result = result + Conversions.ChrW(Conversions.ToInteger(codes[charIndex]) ^ Strings.AscW(Strings.Mid(Pass, passIndex + 1, 1)));
                    passIndex = (passIndex + 1) % Strings.Len(Pass);
                }
            }
            return result;
        }

        internal static string getpwd(XmlElement DBConnectNd)
        {
            if (DBConnectNd == null)
                throw new ArgumentNullException("DBConnectNd");
            
            // GetAttribute yields an empty string when the attribute is missing, so an absent pwd
            // comes back as an empty string rather than null.
            return getpwd(DBConnectNd.GetAttribute("pwd"));
        }

        internal static string getpwd(string pwd)
        {
            if (pwd == null)
                throw new ArgumentNullException("pwd");
            
            if (pwd.StartsWith("###1#", StringComparison.Ordinal))
            {
                pwd = pwd.Substring("###1#".Length);
                string DescryptKey = "/Envelope/Body/Result/Item";
                pwd = VignereXOR(pwd, DescryptKey, false);
            }
            return pwd;
        }
    }
}
