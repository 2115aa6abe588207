/*
 * Text property whose eq and ne criteria become like and not like, so those comparisons use SQL
 * pattern matching.
 */
#region

using System;
using Microsoft.VisualBasic;

#endregion

namespace Aras.Server.Core
{
    [Serializable]
    internal class TextPropertyInfo : PropertyInfo
    {
        #region Constructors

        internal TextPropertyInfo(IInnovatorDataSet rs)
            : base(rs)
        {
        }

        #endregion

        #region PropertyInfo Overrides

        protected override string GetSignByCondition(string condition)
        {
            string sign = "";
            // The condition is lowercased first, so matching is case-insensitive; other conditions
            // use the base mapping.
            if (Strings.LCase(condition) == "eq")
            {
                sign = "like";
            }
            else if (Strings.LCase(condition) == "ne")
            {
                sign = "not like";
            }
            else
            {
                sign = base.GetSignByCondition(condition);
            }

            return sign;
        }

        #endregion
    }
}
