/*
 * Describes one property by name, nullability and value type T, and acts as its factory.
 * CreateProperty returns a fresh, unknown Property<T> that carries the current IsNullable flag and
 * typeof(T). Name and IsNullable are settable, so changing them affects only properties created
 * afterwards.
 */
using System;

namespace Aras.Server.Core.ObjectModel.Generic
{
    internal class PropertyDefinition<T> : IPropertyDefinition
    {
        private Boolean m_IsNullable;
        private String m_Name;
        private Type m_PropertyType;

        public PropertyDefinition(String name, Boolean isNullable)
        {
            m_Name = name;            
            m_IsNullable = isNullable;
            // Fixed at construction and always equal to T, so created properties report the same
            // type they store.
            m_PropertyType = typeof(T);
        }

        public System.Type PropertyType
        {
            get { return m_PropertyType;}
        }

        public bool IsNullable
        {
            get
            {
                return m_IsNullable;
            }
            set
            {
                m_IsNullable = value;
            }
        }

        public string Name
        {
            get
            {
                return m_Name;
            }
            set
            {
                m_Name = value;
            }
        }

        public Property<T> CreatePropertyGeneric()
        {
            return new Property<T>(m_IsNullable, m_PropertyType);
        }

        public IProperty CreateProperty()
        {
            // Goes through the generic factory so both paths build identical Property<T> objects.
            return CreatePropertyGeneric();
        }
    }
}
