/*
 * Describes a property by name, nullability and type, and creates IProperty instances from it.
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
