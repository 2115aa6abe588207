/*
 * An item held as a name-keyed set of IProperty values plus a lazily created map of item-level
 * string attributes. Properties come from definitions, where each DefineProperty call adds one
 * unknown property, from clones of another dictionary's values, or from sharing another item's
 * dictionary outright. Clone builds a new item whose properties are individual clones, but the
 * item attributes are not copied. Property names use the dictionary's default comparer, which is
 * case-sensitive.
 */
using Aras.Server.Core.ObjectModel.ExceptionTypes;
using Aras.Server.Core.ObjectModel.Generic;
using System;
using System.Collections.Generic;

namespace Aras.Server.Core.ObjectModel
{
    internal class ItemObject : System.ICloneable
    {
        private Dictionary<String, IProperty> m_properties;
        private Dictionary<String, String> m_attributes;

        /// <summary>
        /// Each value must implement ICloneable or the cast throws InvalidCastException;
        /// Property&lt;T&gt; does.
        /// </summary>
        protected ItemObject(IDictionary<String, IProperty> properties)
        {
            if (properties == null)
            {
                throw new ArgumentNullException("properties");
            }
            m_properties = new Dictionary<String, IProperty>(50);
            foreach (var keyValuePair in properties)
            {
                Object newProperty = ((System.ICloneable)keyValuePair.Value).Clone();
                m_properties.Add(keyValuePair.Key, (IProperty)newProperty);
            }
        }

        public ItemObject(IEnumerable<IPropertyDefinition> propertiesDefinition)
        {
            if (propertiesDefinition == null)
            {
                throw new ArgumentNullException("propertiesDefinition");
            }
            m_properties = new Dictionary<String, IProperty>(50);

            foreach (var propertyDefinition in propertiesDefinition)
            {
                DefineProperty(propertyDefinition);
            }
        }

        protected ItemObject(ItemObject itemObject)
        {
            if (itemObject == null)
            {
                throw new ArgumentNullException("itemObject");
            }
            // Shares, not copies, the dictionary: defining a property on either item shows in
            // both, while each item keeps its own attributes.
            m_properties = itemObject.m_properties;
        }

        public ItemObject()
        {
            m_properties = new Dictionary<string, IProperty>();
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

        public IProperty DefineProperty(IPropertyDefinition propertyDefinition)
        {
            if (propertyDefinition == null)
            {
                throw new ArgumentNullException("propertyDefinition");
            }

            IProperty property = propertyDefinition.CreateProperty();
            try
            {
                // Dictionary.Add throws ArgumentException for a duplicate name and
                // ArgumentNullException, a subclass, for a null name; both become
                // PropertyAlreadyExistsException, and the new property is discarded.
                m_properties.Add(propertyDefinition.Name, property);
            }
            catch(ArgumentException)
            {
                throw new PropertyAlreadyExistsException();
            }
            return property;
        }

        public IProperty Property(String name)
        {
            // An undefined name throws KeyNotFoundException.
            return m_properties[name];
        }

        public Property<T> Property<T>(String name)
        {
            // The cast throws InvalidCastException when T differs from the stored type, e.g.
            // asking Property<int> for a Property<int?>.
            return (Property<T>)Property(name);
        }    

        public IEnumerable<String> PropertyNames
        {
            get 
            { 
                return m_properties.Keys; 
            }
        }

        public Object Clone()
        {
            // Goes through the cloning constructor, so properties are copied one by one and
            // attributes are left empty.
            return new ItemObject((IDictionary<String, IProperty>)m_properties);
        }
    }
}
