/*
 * Maps multilingual property names to the language-specific column names used in SQL and XML.
 * Column names are built from a property name plus a language suffix, taken either from the
 * session language context or from the cached language list. TransformWhereOrOrderByClause uses
 * the item type's property list to rewrite ${...} tokens in WHERE and ORDER BY text. Other helpers
 * reset parameters that do not apply to multilingual properties and move a multilingual property
 * node into a language-tagged i18n element. All members are static, and the private constructor
 * blocks instances.
 */
using System;
using System.Xml;
using Microsoft.VisualBasic;
using Aras.VisualBasic.CompilerServices;
using System.Text;
using System.Globalization;
using Aras.Server.Core;

namespace Aras.Server.Core
{
  internal class I18NHelper
  {
    #region I18N fields
    public const string NamespaceUri = "http://www.aras.com/I18N";
    public const string NamespacePrefix = "i18n";
    public const string XmlNamespaceUri = "http://www.w3.org/XML/1998/namespace";
    #endregion I18N fields

    #region I18N methods

    /// <summary>
    /// Appends the current session's language suffix; with no session language context the name
    /// comes back unchanged.
    /// </summary>
    public static string GetRealColumnNm(string mlPropNm)
    {
      if (I18nSessionContext.Current != null)
        return mlPropNm + I18nSessionContext.Current.GetLanguageSuffix();
      else
        return mlPropNm;
    }

    /// <summary>
    /// Looks the code up in the cached language list with an exact ordinal match and appends that
    /// language's suffix; an unknown code yields an empty string rather than the bare name.
    /// </summary>
    public static string GetRealColumnNmByLangCode(string mlPropNm, string langCode)
    {
      LanguagesList languages = InnovatorServerContext.Current.CCO.Cache.GetLanguagesListFromCache();

      foreach (LanguagesList.LanguageInfo langItems in languages)
      {
        if (string.Equals(langItems.Code, langCode, StringComparison.Ordinal))
        {
          return mlPropNm + langItems.Suffix;
        }
      }

      return "";
    }

    /// <summary>
    /// Same as GetRealColumnNm but with the default language suffix.
    /// </summary>
    public static string GetDefaultColumnNm(string mlPropNm)
    {
      if (I18nSessionContext.Current != null)
        return mlPropNm + I18nSessionContext.Current.GetDefaultLanguageSuffix();
      else
        return mlPropNm;
    }

    /// <summary>
    /// Builds a call to the database's null-replacement function over the session-language column
    /// and the default-language column, so a missing translation falls back to the default value;
    /// requires a current I18nSessionContext.
    /// </summary>
    internal static string GetMlPropNm4SqlQuery(string propNm, IInnovatorDatabase conn)
    {
      I18nSessionContext langCont = I18nSessionContext.Current;
      string rcolumnNm = GetRealColumnNm(propNm);
      string rdefcolumnNm = GetRealColumnNmByLangCode(propNm, langCont.GetDefaultLanguageCode());
      return string.Format(CultureInfo.InvariantCulture, "{0}({1}, {2})", conn.sqlNull(), rcolumnNm, rdefcolumnNm);
    }

    internal static PropertyTranslationsList GetTranslationsList4Property(string mlPropName, string sourceItemTypeId)
    {
      return GetTranslationsList4Property(mlPropName, sourceItemTypeId, true);
    }

    internal static PropertyTranslationsList GetTranslationsList4Property(string mlPropName, string sourceItemTypeId, bool setDefaultValues)
    {
      return PropertyTranslationsList.Create(mlPropName, sourceItemTypeId, setDefaultValues);
    }


    /*
     * Sets the flag parameters to "0" and the remaining parameters to NULL so that
     * values which do not apply are not kept in the db.
      */
    public static void HandleUnchangebleProps(InnovatorDBCommandParameterCollection cmdParams)
    {
      // Flag parameters are forced to "0", and any that are missing are added as boolean.
      string[] aValues = new[] { "@is_keyed", "@is_required", "@is_indexed" };
      // These are set to NULL; when missing, @pattern is added as a string and the others as
      // integers.
      string[] nValues = new[] { "@keyed_name_order", "@order_by", "@pattern" };



      int i = 0;
      string cur = null;
      for (i = 0; i <= aValues.Length - 1; i++)
      {
        cur = aValues[i];
        if (cmdParams[cur] != null)
        {
          cmdParams[cur].Value = "0";
        }
        else
        {
          cmdParams.Add(cur, InnovatorDataType.boolean_).Value = "0";
        }
      }
      InnovatorDataType type = InnovatorDataType.undefined;

      for (i = 0; i <= nValues.Length - 1; i++)
      {
        cur = nValues[i];
        if (0 == Microsoft.VisualBasic.CompilerServices.Operators.CompareString(cur, "@pattern", false))
          type = InnovatorDataType.string_;
        else
          type = InnovatorDataType.integer_;
        if (cmdParams[cur] != null)
        {
          cmdParams[cur].Value = DBNull.Value;
        }
        else
        {
          cmdParams.Add(cur, type).Value = DBNull.Value;
        }
      }
    }

    internal static void MoveMLPropNdToRequiredTranslationPropNd(XmlElement itm, string mlPropNm, PropertiesList itProps)
    {
      // The node is the child element named after the property; without it nothing changes.
      XmlElement mlPropNd = (XmlElement)itm.SelectSingleNode(mlPropNm);

      if (mlPropNd == null)
        return;

      PropertyInfo pi = null;
      for (int i = 0; i <= itProps.Count - 1; i++)
      {
        pi = itProps[i];
        // Matches the property entry for this multilingual name whose column is the current
        // session language's column.
        if ((0 == Operators.CompareString(pi.Ml_prop_name, mlPropNm, false)) && (0 == Operators.CompareString(pi.Name, GetRealColumnNm(mlPropNm), false)))
        {
          //create property
          XmlElement propNd = (XmlElement)itm.SelectSingleNode(pi.Xpath);
          XmlAttribute xmlAttr = null;

          // With no node at the property's XPath, a new i18n-namespaced element carrying an
          // xml:lang attribute is appended.
          if (propNd == null)
          {
            propNd = (XmlElement)itm.AppendChild(itm.OwnerDocument.CreateElement(NamespacePrefix, mlPropNm, NamespaceUri));
            xmlAttr = propNd.OwnerDocument.CreateAttribute("xml:lang", XmlNamespaceUri);
            propNd.SetAttributeNode(xmlAttr);
          }

          //copy attributes
          foreach (XmlAttribute attr in mlPropNd.Attributes)
          {
            xmlAttr = attr;
            propNd.SetAttribute(xmlAttr.Name, xmlAttr.Value);
          }
          // The copied attributes may carry another xml:lang, so it is reset to the session
          // language after copying.
          propNd.SetAttribute("xml:lang", I18nSessionContext.Current.GetLanguageCode());
          //copy value
          propNd.InnerText = mlPropNd.InnerText;

          //remove ML prop
          mlPropNd.ParentNode.RemoveChild(mlPropNd);
        }
      }
    }

    internal static string TransformWhereOrOrderByClause(ItemTypeInfo itemTypeInfo, string clause)
    {
      return TransformWhereOrOrderByClause(itemTypeInfo, clause, false);
    }

    /// <summary>
    /// Replaces tokens like ${name} or ${name|lang='de'} with real column names and leaves tokens
    /// inside quoted literals alone. Example with instance table PART and clause
    /// [PART].${name}='A': the text before the token ends in a dot with the table name right before
    /// it in brackets, so corr is 4+2+1=7. The prefix [PART]. is cut off and repeated, giving
    /// ISNULL([PART].&lt;session column&gt;,[PART].&lt;default column&gt;)='A'.
    /// </summary>
    internal static string TransformWhereOrOrderByClause(ItemTypeInfo itemTypeInfo, string clause, bool isOrderBy)
    {
      //for performance
      if (string.IsNullOrEmpty(clause))
      {
        return clause;
      }

      // Clauses without any token are returned unchanged.
      if (clause.IndexOf("${", StringComparison.Ordinal) < 0)
      {
        return clause;
      }

      int indx = 0;
      StringBuilder newClause = new StringBuilder();
      string clss = itemTypeInfo.Instance_data;
      string[] tmpStrArr = null;

      string clauseProp;
      string propSplittedValue = string.Empty;
      string lng = null;

      bool isCorrectPropParam = false;
      bool notLngExplicitly = true;
      bool isFirst = true;

      string propNm = null;
      int plain = 0, bracket = 0;
      do
      {
        // The first pass searches from 0 and later passes from plain+1, so a token left in place
        // at plain is not found again.
        bracket = clause.IndexOf("${", Conversions.ToInteger(Interaction.IIf(isFirst, 0, plain + 1)), StringComparison.Ordinal);
        tmpStrArr = Strings.Split(clause.Substring(0, bracket), "'");
        propNm = "";
        indx = -1;

        // An odd count of pieces after splitting on quotes means an even number of quotes before
        // the token, so the token lies outside a string literal.
        if (tmpStrArr.Length == 1 || tmpStrArr.Length % 2 == 1)
        {
          indx = clause.IndexOf("}", bracket, StringComparison.Ordinal);
          if (indx > -1)
          {
            // Text between ${ and the closing brace, e.g. name|lang='de'.
            clauseProp = checked(clause.Substring(bracket + 2, indx - bracket - 2));

            tmpStrArr = Strings.Split(clauseProp, "|");
            propSplittedValue = Strings.Trim(tmpStrArr[0]);
            isCorrectPropParam = true;
            if (tmpStrArr.Length > 1)
            {
              notLngExplicitly = false;
              lng = tmpStrArr[1];

              // lang='de' splits into two parts, and trimming then dropping the first and last
              // character leaves de; any other shape marks the token as invalid.
              tmpStrArr = Strings.Split(lng, "=");
              if (tmpStrArr.Length == 2)
              {
                lng = Strings.Trim(tmpStrArr[1]);
                lng = lng.Substring(1, lng.Length - 2);
              }
              else
              {
                isCorrectPropParam = false;
              }
            }
            else
            {
              notLngExplicitly = true;
              // Without an explicit language the session language is used.
              lng = I18nSessionContext.Current.GetLanguageCode();
            }

            if (isCorrectPropParam)
            {
              PropertiesList propertiesList = itemTypeInfo.GetProperties(InnovatorServerContext.Current.CCO.Cache);

              for (int i = 0; i <= propertiesList.Count - 1; i++)
              {
                PropertyInfo pi = propertiesList[i];
                // The last matching property wins; no match leaves propNm empty.
                if (0 == Operators.CompareString(pi.Ml_prop_name, propSplittedValue, false) && 0 == Operators.CompareString(pi.Lang_code, lng, false))
                  propNm = pi.Name;
              }
            }
          }
        }

        // For an unresolved token, the text up to the token is copied and plain stops at the ${,
        // so the token text itself is copied on a later pass.
        if (0 == Operators.CompareString(propNm, "", false))
        {
          newClause.Append(clause.Substring(plain, checked(bracket - plain)));
          plain = bracket;
        }
        else
        {
          // ISNULL wrapping with the default column happens only for implicit-language tokens
          // outside ORDER BY clauses.
          if (notLngExplicitly && (!isOrderBy))
          {
            string wholeClausePart = clause.Substring(plain, checked(bracket - plain));
            if (wholeClausePart.Length > 0 && wholeClausePart.LastIndexOf(".", StringComparison.Ordinal) == wholeClausePart.Length - 1)
            {
              int corr = 0;
              // corr becomes 1 when the table name sits right before the dot inside one-character
              // delimiters, as in [PART].; the cut then covers the name, both delimiters and the
              // dot, e.g. PART. gives 5 and [PART]. gives 7.
              if (wholeClausePart.ToUpperInvariant().LastIndexOf(clss.ToUpperInvariant(), StringComparison.Ordinal) + clss.Length == wholeClausePart.Length - 2)
              {
                corr = 1;
              }
              corr = clss.Length + 2 * corr + 1;
              newClause.Append(wholeClausePart.Substring(0, checked(wholeClausePart.Length - corr)));
              newClause.Append("ISNULL(");
              newClause.Append(wholeClausePart.Substring(checked(wholeClausePart.Length - corr)));
              newClause.Append(propNm);
              newClause.Append(",");
              newClause.Append(wholeClausePart.Substring(checked(wholeClausePart.Length - corr)));
              newClause.Append(GetDefaultColumnNm(propSplittedValue));
              newClause.Append(")");

            }
            else
            {
              // The preceding text does not end in a dot, so the columns are written without a
              // prefix.
              newClause.Append(wholeClausePart);
              newClause.Append("ISNULL(");
              newClause.Append(propNm);
              newClause.Append(",");
              newClause.Append(GetDefaultColumnNm(propSplittedValue));
              newClause.Append(")");
            }


          }
          else
          {
            newClause.Append(clause.Substring(plain, checked(bracket - plain)));
          }
          // Moves past the closing brace so the token text is not copied.
          plain = indx + 1;
        }
        isFirst = false;
      }
      while (!(plain >= clause.Length || clause.IndexOf("${", plain + 1, StringComparison.Ordinal) <= -1));

      // Copies whatever follows the last processed position.
      newClause.Append(clause.Substring(plain));
      return newClause.ToString();
    }

    #endregion I18N methods

    private I18NHelper()
    {
    }
  }
}
