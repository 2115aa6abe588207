/*
 * Keeps command parameters as an ordered list in insertion order. Count also serves as the running
 * number in GetUniqueParameterName, and the SQL Server command reads the entries by position when
 * it builds its SqlCommand parameters.
 */
namespace Aras.Server.Core
{
    using System;
	using System.Collections.Generic;

    public class InnovatorDBCommandParameterCollection
    {
        private List<InnovatorDBCommandParameter> arrList;

        internal InnovatorDBCommandParameterCollection()
        {
            arrList = new List<InnovatorDBCommandParameter>();
        }

        /// <summary>
        /// Starts with one parameter taken from the criteria, or with none when the criteria is of
        /// the Where type.
        /// </summary>
        internal InnovatorDBCommandParameterCollection(ItemCriteria criteria)
            : this()
        {
            Add(criteria);
        }

        internal void Add(InnovatorDBCommandParameter param)
        {
            arrList.Add(param);
        }

        internal InnovatorDBCommandParameter Add(String paramName, InnovatorDataType dataType)
        {
            InnovatorDBCommandParameter param = new InnovatorDBCommandParameter(paramName, dataType);
            arrList.Add(param);
            return param;
        }

        internal void Add(String paramName, InnovatorDataType dataType, object value)
        {
            arrList.Add(new InnovatorDBCommandParameter(paramName, dataType, value));
        }

        /// <summary>
        /// Where criteria add nothing; every other criteria type adds its name, type and value as a
        /// new parameter. A null itemCriteria throws on the property read.
        /// </summary>
        internal void Add(ItemCriteria itemCriteria)
        {
            if (itemCriteria.CriteriaType != ItemCriteriaType.Where)
                this.Add(itemCriteria.ParamName, itemCriteria.ParamType, itemCriteria.ParamValue);
        }

        internal void Clear()
        {
            arrList.Clear();
        }

        internal int Count
        {
            get { return arrList.Count; }
        }

        internal InnovatorDBCommandParameter this[int index]
        {
            get { return arrList[index]; }
        }

        /// <summary>
        /// Does a linear scan with ordinal, case-sensitive comparison. Add never checks names, so
        /// when names are duplicated the first one added wins, and an unknown name returns null
        /// rather than throwing.
        /// </summary>
        internal virtual InnovatorDBCommandParameter this[String key]
        {
            //Limitations:
            //1) Implements search only by "Name" property.
            //2) Case sensitive search.
            get 
            {
                if (key == null) { throw new ArgumentNullException("key"); }
                InnovatorDBCommandParameter currentVal = null;

                for (Int32 i = 0; i <= (arrList.Count - 1); i++)
                {
                    currentVal = arrList[i];
                    if(String.Equals(currentVal.Name, key, StringComparison.Ordinal))
                    {
                        return currentVal;
                    }
                }

                return null;
            }
        }  

        /// <summary>
        /// Removes only the first matching occurrence; a parameter that is not in the list is
        /// ignored.
        /// </summary>
        internal void Remove(InnovatorDBCommandParameter obj)
        {
            arrList.Remove(obj);
        }
    }
}
