/*
 * Turns a request for items into a SQL filter that comes from exactly one of three sources: a
 * single id, a comma-separated id list, or a raw where clause. The constructors read the id,
 * idlist and where attributes of an item element, or take ids directly, and reject input that sets
 * none of them or more than one. Id and idlist criteria fill a parameter name, value and type for
 * the caller to bind, while a where clause is validated, escaped and kept as the clause text
 * itself. SqlClause then joins the optional column name, an operator picked from the condition,
 * and the parameter. Call SetCriteriaCondition before reading SqlClause, because the operator is
 * computed on each read.
 */
using Aras.IOM;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Aras.VisualBasic.CompilerServices;


namespace Aras.Server.Core
{
    internal class ItemCriteria
    {
        private readonly IErrorLookup _errorLookup;
        private ItemCriteriaType _criteriaType;
        private string _columnName;
        private InnovatorDataType _paramType;

        private string _paramValue;
        private string _paramName;
        /// <summary>
        /// Static, so one validator is shared by every instance; it takes the error lookup of
        /// whichever instance first reads WhereClauseValidator, and later instances keep using that
        /// lookup.
        /// </summary>
        private static WhereClauseHelper _whereClauseValidator;



        /// <summary>
        /// Equal gives " = " or " IN "; any other condition gives " != " or " NOT IN ".
        /// </summary>
        private ItemCriteriaCondition _criteriaCondition = ItemCriteriaCondition.Equal;


        internal void SetCriteriaCondition(ItemCriteriaCondition criteriaCondition)
        {
            _criteriaCondition = criteriaCondition;
        }

        private WhereClauseHelper WhereClauseValidator
        {
            get
            {
                if (_whereClauseValidator == null)
                {
                    _whereClauseValidator = new WhereClauseHelper();
                    _whereClauseValidator.ErrorLookup = _errorLookup;
                }
                return _whereClauseValidator;
            }
        }

        private ItemCriteria(IErrorLookup errorLookup)
        {
            _errorLookup = errorLookup;
        }

        /// <summary>
        /// No column name is set here, so SqlClause for an id or idlist is just the parameter or
        /// subquery, with no left-hand side.
        /// </summary>
        internal ItemCriteria(IErrorLookup errorLookup, XmlElement item)
            : this(errorLookup, item.GetAttribute("id"), item.GetAttribute("idlist"), item.GetAttribute("where"))
        {
        }

        internal ItemCriteria(IErrorLookup errorLookup, string columnName, XmlElement item)
            : this(errorLookup, item.GetAttribute("id"), item.GetAttribute("idlist"), item.GetAttribute("where"))
        {
            _columnName = columnName;
        }

        internal ItemCriteria(IErrorLookup errorLookup, string columnName, IList<string> idlist)
            : this(errorLookup, idlist)
        {
            _columnName = columnName;
        }

        /// <summary>
        /// The item of one id, matched on columnName.
        /// </summary>
        internal ItemCriteria(IErrorLookup errorLookup, string columnName, string id)
            : this(errorLookup, new[] { id })
        {
            _columnName = columnName;
        }

        /// <summary>
        /// A null list throws MissingCriteriaException; a one-element list becomes an Id criterion
        /// rather than an Idlist.
        /// </summary>
        internal ItemCriteria(IErrorLookup errorLookup, IList<string> idlist)
            : this(errorLookup)
        {
            if (idlist == null)
            {
                throw ServerExceptionFactory.Create(errorLookup, typeof(MissingCriteriaException));
            }
            if (idlist.Count == 1)
            {
                InitializeId(idlist[0]);
            }
            else
            {
                InitializeIdlist(idlist);
            }
        }


        /// <summary>
        /// The sources are exclusive: id together with idlist throws, and so does id or idlist
        /// together with where, because backSearch is still true at the second check. For example,
        /// id "A" with where "x" is rejected as ambiguous, and all three empty is rejected as
        /// missing.
        /// </summary>
        private ItemCriteria(IErrorLookup errorLookup, string id, string idlist, string where)
            : this(errorLookup)
        {
            bool backSearch = false;

            if (!string.IsNullOrEmpty(id))
            {
                backSearch = true;
                _criteriaType = ItemCriteriaType.Id;
            }
            if (backSearch) // id is set. make sure nothing else is set 
            {
                if (!string.IsNullOrEmpty(idlist))
                {
                    throw ServerExceptionFactory.Create(errorLookup, typeof(AmbiguousCriteriaException));
                }
            }

            if (!string.IsNullOrEmpty(idlist))
            {
                backSearch = true;
                _criteriaType = ItemCriteriaType.Idlist;
            }
            if (backSearch) // idlist is set. make sure nothing else is set 
            {
                if (!string.IsNullOrEmpty(where))
                {
                    throw ServerExceptionFactory.Create(errorLookup, typeof(AmbiguousCriteriaException));
                }
            }
            else
            {
                if (string.IsNullOrEmpty(where))
                {
                    throw ServerExceptionFactory.Create(errorLookup, typeof(MissingCriteriaException));
                }

                _criteriaType = ItemCriteriaType.Where;
                // Only the where branch fills _paramValue at this point; the id and idlist
                // branches fill it in the switch below.
                _paramValue = WhereClauseValidator.ValidateAndEscapeWhereClause(where);
            }

            switch (_criteriaType)
            {
                case ItemCriteriaType.Id:
                    InitializeId(id);
                    break;
                case ItemCriteriaType.Idlist:
                    // Splitting "A,B" gives two entries and an Idlist criterion; an idlist with no
                    // comma gives one entry and falls through to InitializeId.
                    InitializeIdlist(idlist.Split(Conversions.ToChar(",")));
                    break;
                default:
                    // A where criterion has no bound parameter; SqlClause returns the escaped
                    // clause stored in _paramValue.
                    _paramName = "";
                    break;
            }
        }

        private void InitializeId(string id)
        {
            _paramName = "@id";
            _paramValue = id;
            _criteriaType = ItemCriteriaType.Id;
            _paramType = InnovatorDataType.item_;

            // The id is checked with Utilities.IsIdValid only after the fields have been assigned.
            Utilities.IsIdValid(_paramValue, true);
        }
        private void InitializeIdlist(IList<string> idlist)
        {
            if (Utilities.IsIdListStandard(idlist))
            {
                if (idlist.Count > 1)
                {
                    _paramName = "@idlist";
                    _paramType = InnovatorDataType.text_;
                    _criteriaType = ItemCriteriaType.Idlist;
                }
                else
                {
                    InitializeId(idlist[0]);
                }
                // The value is joined back into comma-separated text for both branches, so the
                // single-entry case yields just that id.
                _paramValue = string.Join(",", idlist);
            }
            else
            {
                // A non-standard list raises a plain ArgumentException that quotes the joined
                // list, not an exception from ServerExceptionFactory.
                throw new ArgumentException("\"" + string.Join(",", idlist) + "\" is not a valid idlist");
            }
        }

        internal string ColumnName
        {
            set { _columnName = value; }
        }

        internal InnovatorDataType ParamType
        {
            get { return _paramType; }
        }

        internal string ParamName
        {
            get { return _paramName; }
            // SqlClause reads this property rather than the field, so a name set here appears in
            // the generated clause.
            set { _paramName = value; }
        }

        internal string ParamValue
        {
            get { return _paramValue; }
        }

        internal ItemCriteriaType CriteriaType
        {
            get { return _criteriaType; }
        }

        internal string SqlClause
        {
            get
            {
                var result = "";
                switch (_criteriaType)
                {
                    case ItemCriteriaType.Id:
                        if (!string.IsNullOrEmpty(_columnName))
                        {
                            result = _columnName + GetSqlOperatorBasedOnCondition();
                        }
                        result += ParamName;
                        break;
                    case ItemCriteriaType.Idlist:
                        if (!string.IsNullOrEmpty(_columnName))
                        {
                            result = _columnName + GetSqlOperatorBasedOnCondition();
                        }
                        //check the table function- innovator.GenerateTableOfIDs
                        result += "(SELECT [ID] FROM   [innovator].[GenerateTableOfIDs]( " + ParamName + " ))";
                        break;
                    default:
                        result = _paramValue;
                        break;
                }
                return result;
            }
        }

        /// <summary>
        /// Returns an empty string for a Where criterion, but SqlClause calls this only for Id and
        /// Idlist criteria.
        /// </summary>
        private string GetSqlOperatorBasedOnCondition()
        {
            string result = "";
            if (_criteriaType == ItemCriteriaType.Id)
            {
                if (_criteriaCondition == ItemCriteriaCondition.Equal)
                {
                    result = " = ";
                }
                else
                {
                    result = " != ";
                }
            }
            else if (_criteriaType == ItemCriteriaType.Idlist)
            {
                if (_criteriaCondition == ItemCriteriaCondition.Equal)
                {
                    result = " IN ";
                }
                else
                {
                    result = " NOT IN ";
                }
            }

            return result;
        }
    }
}
