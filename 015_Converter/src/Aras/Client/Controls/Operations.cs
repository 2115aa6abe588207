using System;
using Converter;

namespace Aras.Client.Controls
{
    /// <summary>
    /// Each negative value is the negation of its positive counterpart minus one (Eq = 1, Ne = -2),
    /// so ~x maps an operation to its opposite.
    /// </summary>
    enum Operation
    {
        Eq = 1,    //=
        Ne = -2,    //<>
        Like = 2,    //like
        NotLike = -3,    //not like
        Null = 3,    //is null
        NotNull = -4,    //is not null
        Between = 4,    //between
        NotBetween = -5,    //not between
        Lt = 5,    //<
        Ge = -6,    //>=
        Le = 6,    //<=
        Gt = -7,    //>
    }
}

namespace Converter.AdvancedMode
{
    interface IOperationConverter
    {
        /// <summary>
        /// Parameters are untyped, and their count and meaning depend on the operation.
        /// </summary>
        string ToAml(params Object[] parameters);
    }
}
