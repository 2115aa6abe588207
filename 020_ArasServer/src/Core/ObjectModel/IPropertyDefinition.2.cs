/*
 * Describes a named property and creates IProperty instances of its PropertyType.
 */
using System;

namespace Aras.Server.Core.ObjectModel
{
    internal interface IPropertyDefinition
    {
        bool IsNullable { get; set; }
        string Name { get; set; }
        IProperty CreateProperty();
        Type PropertyType { get; }
    }
}
