/*
 * One property value is held as an object, with its runtime Type, an attribute map, nullable and
 * unknown flags, and a Cleanup step.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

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
