/*
 * Lets callers name an ItemObject property with a lambda such as x => x.Name instead of a string
 * literal. GetPropertyName reduces the lambda to a member name, and each public extension looks
 * that name up with ItemObject.Property and forwards to the matching IProperty member. The lookup
 * uses a dictionary indexer, so a member that has no defined property throws KeyNotFoundException
 * rather than a model exception.
 */
using Aras.Server.Core.ObjectModel.ExceptionTypes;
using System;
using System.Collections.Generic;
using System.Linq.Expressions;

namespace Aras.Server.Core.ObjectModel.Extensions
{
    internal static class ItemObjectExtension
    {
        private static String GetPropertyName(LambdaExpression expression)
        {
            String propertyName = null;
            Expression bodyExpression = expression.Body;

            // Only a member access is accepted, after unwrapping the boxing conversion added for
            // value-typed properties; a call or constant body has no single member name to use.
            if (bodyExpression.NodeType == ExpressionType.Convert)
            {
                // With a value-typed member, x => x.Count compiles to Convert(x.Count) because the
                // delegate returns Object; the operand is the real member access.
                bodyExpression = ((UnaryExpression)bodyExpression).Operand;
            }

            if (bodyExpression.NodeType != ExpressionType.MemberAccess)
            {
                throw new InvalidExpressionException();
            }

            MemberExpression memberExpression = (MemberExpression)bodyExpression;
            // Only the last member name is used and nothing checks it against T, so x => x.A.B
            // resolves to "B".
            propertyName = memberExpression.Member.Name;

            return propertyName;
        }

        public static Boolean IsUnknown<T>(this T itemObject, Expression<Func<T, Object>> exp) where T : ItemObject
        {
            String propertyName = GetPropertyName(exp);
            return itemObject.Property(propertyName).IsUnknown;
        }

        public static Boolean IsNullable<T>(this T itemObject, Expression<Func<T, Object>> exp) where T : ItemObject
        {
            String propertyName = GetPropertyName(exp);
            return itemObject.Property(propertyName).IsNullable;
        }

        public static IDictionary<String, String> GetAttributes<T>(this T itemObject, Expression<Func<T, Object>> exp) where T : ItemObject
        {
            String propertyName = GetPropertyName(exp);
            return itemObject.Property(propertyName).Attributes;
        }

        public static void Cleanup<T>(this T itemObject, Expression<Func<T, Object>> exp) where T : ItemObject
        {
            String propertyName = GetPropertyName(exp);
            // Marks the property unknown again and drops its attributes; later reads of Value
            // throw until it is set anew.
            itemObject.Property(propertyName).Cleanup();
        }
    }
}
