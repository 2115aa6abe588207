/*
 * Chooses the converter class for an operation and caches one instance per category in a
 * dictionary. As a result, the grammar loading in the sets converter happens at most once per
 * factory.
 */
using System;
using System.Collections.Generic;
using Aras.Client.Controls;

namespace Converter.AdvancedMode
{
	internal class OperationConverterFactory : IOperationConverterFactory
	{
		/// <summary>
		/// Keyed by category name ("unary", "const" or "sets") and filled on the first request for
		/// that category.
		/// </summary>
		private Dictionary<string, IOperationConverter> instances = new Dictionary<string, IOperationConverter>();

		#region IOperationConverterFactory Members

		public IOperationConverter CreateOperationConverter(Operation operation)
		{
			switch (operation)
			{
				#region UnaryOperationConverter
				case Operation.NotNull:
				case Operation.Null:
					{
						if (!instances.ContainsKey("unary")) instances["unary"] = new UnaryOperationConverter();
						return instances["unary"];
					}
				#endregion

				#region ConstantOperationConverter
				case Operation.Gt:
				case Operation.Ge:
				case Operation.NotBetween:
				case Operation.Between:
				case Operation.Lt:
				case Operation.Le:
					{
						if (!instances.ContainsKey("const")) instances["const"] = new ConstantOperationConverter();
						return instances["const"];
					}
				#endregion

				#region SetsOperationConverter
				case Operation.NotLike:
				case Operation.Ne:
				case Operation.Eq:
				case Operation.Like:
					{
						if (!instances.ContainsKey("sets")) instances["sets"] = new SetsOperationConverter();
						return instances["sets"];
					}
				#endregion
			}

			// Operations outside the three groups get no converter.
			return null;
		}

		#endregion
	}
}
