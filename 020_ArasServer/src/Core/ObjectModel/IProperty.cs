/*
 * A typed property value: GetValue and SetValue work with object, and PropertyType reports the
 * actual type.
 */
using System;
using System.Collections.Generic;

namespace Aras.Server.Core.ObjectModel
{
  internal interface IProperty
  {
    bool IsNullable { get; }
    bool IsUnknown { get; }
    void Cleanup();
    IDictionary<string, string> Attributes { get; }
    object GetValue();
    void SetValue(object value);
    Type PropertyType { get; }
  }
}
