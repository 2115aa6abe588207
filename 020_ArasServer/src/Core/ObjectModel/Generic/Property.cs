/*
 * Holds one typed value of an item property with a nullable flag, an unknown flag and a lazily
 * created string attribute map. A property starts unknown: reading Value then throws, and any
 * accepted write makes it known. Cleanup returns it to unknown and drops the attributes. GetValue
 * and SetValue give untyped access through IProperty for callers that do not know T. Clone copies
 * nullability, type and value, deep when the value is ICloneable, but not the attributes.
 */
using Aras.Server.Core.ObjectModel.ExceptionTypes;
using System;
using System.Collections.Generic;

namespace Aras.Server.Core.ObjectModel.Generic
{
    internal class Property<T> : IProperty, System.ICloneable
    {
        private Boolean m_isUnknown;
        private Boolean m_isNullable;
        private Dictionary<String, String> m_attributes;
        private T m_value;
        /// <summary>
        /// Supplied by the creator rather than taken from T; PropertyDefinition passes typeof(T).
        /// </summary>
        private Type m_PropertyType;

        public Property(Boolean isNullable, Type propertyType)
        {
            m_isNullable = isNullable;
            m_isUnknown = true;
            m_PropertyType = propertyType;
        }

        public System.Type PropertyType
        {
            get { return m_PropertyType;}
        }

        public T Value
        {
            get
            {
                if (m_isUnknown)
                {
                    throw new PropertyIsUnknownException();
                }
                return m_value;
            }
            set
            {
                // Because value == null must also hold, a non-nullable Property<int> accepts 0,
                // while a non-nullable Property<string> or Property<int?> rejects null.
                if(m_isNullable == false && EqualityComparer<T>.Default.Equals(value, default(T)) && value == null)
                {
                    throw new PropertyIsNotNullableException();
                }

                m_isUnknown = false;
                m_value = value;
            }
        }

        public object GetValue()
        {
            return this.Value;
        }

        public void SetValue(object value)
        {
            // Unboxing null into a non-nullable value type throws NullReferenceException, and a
            // boxed value of another type throws InvalidCastException.
            this.Value = (T)value;
        }

        public IDictionary<String, String> Attributes
        {
            get
            {
                if (m_attributes == null)
                {
                    m_attributes = new Dictionary<String, String>();
                }

                return m_attributes;
            }
        }
        
        public Boolean IsNullable 
        { 
            get 
            { 
                return m_isNullable; 
            } 
        }

        public Boolean IsUnknown 
        { 
            get 
            { 
                return m_isUnknown; 
            } 
        }

        public void Cleanup()
        {
            // The old m_value stays in the field but cannot be read, because the getter checks
            // m_isUnknown first.
            m_isUnknown = true;
            m_attributes = null;
        }

        public Object Clone()
        {
            // The clone gets no attributes, so values such as tz_name must be set again on it.
            Property<T> clone = new Property<T>(this.IsNullable, this.PropertyType);

            // An unknown source yields an unknown clone; reading this.Value here would throw
            // otherwise.
            if (this.IsUnknown == false)
            {
                // if value is ICloneable
                if (this.Value is System.ICloneable)
                {
                    // clone
                    clone.Value = (T)((System.ICloneable)this.Value).Clone();
                }
                else
                {
                    // just pass it
                    clone.Value = this.Value;
                }
            }

            return clone;
        }
    }
}
