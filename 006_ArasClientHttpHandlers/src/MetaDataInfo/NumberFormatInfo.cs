/*
 * Builds a data-contract object whose members are named after the keys of a CLDR number bundle,
 * and fills seven of them with the separators and symbols of a .NET culture. The base class
 * receives the locale first. It also gets the same directory as DateFormatInfo, with number.js as
 * the file name.
 */
namespace Aras.Client.HttpHandlers.MetaDataInfo
{
    using System.Runtime.Serialization;
    using System.Web;
    using System.Globalization;

    /// <summary>
    /// Only DataMember fields are serialized, under their Name keys. The pattern, currency-spacing,
    /// infinity, list, exponential and currencyDecimal keys are never assigned here and keep null.
    /// </summary>
    [DataContract]
    public class NumberFormatInfo : AFormatInfo
    {
        #region "Private fields"

        [DataMember(Name = "scientificFormat")]
        private string _scientificFormat;
        [DataMember(Name = "currencySpacing-afterCurrency-currencyMatch")]
        private string _currencySpacing_afterCurrency_currencyMatch;
        [DataMember(Name = "infinity")]
        private string _infinity;
        [DataMember(Name = "list")]
        private string _list;
        [DataMember(Name = "percentSign")]
        private string _percentSign;
        [DataMember(Name = "minusSign")]
        private string _minusSign;
        [DataMember(Name = "currencySpacing-beforeCurrency-surroundingMatch")]
        private string _currencySpacing_beforeCurrency_surroundingMatch;
        [DataMember(Name = "decimalFormat-short")]
        private string _decimalFormat_short;
        [DataMember(Name = "currencySpacing-afterCurrency-insertBetween")]
        private string _currencySpacing_afterCurrency_insertBetween;
        [DataMember(Name = "nan")]
        private string _nan;
        [DataMember(Name = "plusSign")]
        private string _plusSign;
        [DataMember(Name = "currencySpacing-afterCurrency-surroundingMatch")]
        private string _currencySpacing_afterCurrency_surroundingMatch;
        [DataMember(Name = "currencySpacing-beforeCurrency-currencyMatch")]
        private string _currencySpacing_beforeCurrency_currencyMatch;
        [DataMember(Name = "currencyFormat")]
        private string _currencyFormat;
        [DataMember(Name = "perMille")]
        private string _perMille;
        [DataMember(Name = "group")]
        private string _group;
        [DataMember(Name = "percentFormat")]
        private string _percentFormat;
        [DataMember(Name = "decimalFormat-long")]
        private string _decimalFormat_long;
        [DataMember(Name = "decimalFormat")]
        private string _decimalFormat;
        [DataMember(Name = "decimal")]
        private string _decimal;
        [DataMember(Name = "currencySpacing-beforeCurrency-insertBetween")]
        private string _currencySpacing_beforeCurrency_insertBetween;
        [DataMember(Name = "exponential")]
        private string _exponential;
        [DataMember(Name = "currencyDecimal")]
        private string _currencyDecimal;
        #endregion

        #region "Class overrides"

        protected override string SourceDirectoryPath
        {
            // Needs a current request, since HttpContext.Current is null outside one.
            get { return HttpContext.Current.Server.MapPath("~/javascript/dojo/cldr/nls"); }
        }

        protected override string SourceFileName
        {
            get { return "number.js"; }
        }

        #endregion

        #region "Construction"

        /// <summary>
        /// The base constructor runs with the same locale before this body does.
        /// </summary>
        public NumberFormatInfo(string locale)
            : base(locale)
        {
            // The full namespace is needed because this class shares the name NumberFormatInfo
            // with the System.Globalization type. GetCultureInfo throws CultureNotFoundException
            // for an unknown locale.
            System.Globalization.NumberFormatInfo info = CultureInfo.GetCultureInfo(locale).NumberFormat;
            _plusSign = info.PositiveSign;
            _minusSign = info.NegativeSign;
            // Group and decimal separators come from the Number* properties, not from the
            // Currency* or Percent* ones: en-US gives "," and ".", while de-DE gives "." and ",".
            _group = info.NumberGroupSeparator;
            _nan = info.NaNSymbol;
            _decimal = info.NumberDecimalSeparator;
            _percentSign = info.PercentSymbol;
            _perMille = info.PerMilleSymbol;
        } 
        #endregion
    }
}
