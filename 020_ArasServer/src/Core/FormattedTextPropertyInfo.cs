/*
 * A serializable TextPropertyInfo subtype that adds no behavior; its constructor only passes the
 * record set to the base.
 */
using System;

namespace Aras.Server.Core
{
    [Serializable]
    internal class FormattedTextPropertyInfo : TextPropertyInfo
    {
        #region Constructors

        internal FormattedTextPropertyInfo(IInnovatorDataSet rs)
            : base(rs)
        {
        }

        #endregion
    }
}
