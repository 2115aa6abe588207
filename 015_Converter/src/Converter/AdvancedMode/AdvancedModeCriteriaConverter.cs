/*
 * Keeps the two-way mapping between AML condition names such as "eq" or "not between" and
 * Operation values. It turns a criteria value into AML by handing it to the converter its factory
 * picks for the operation. The reverse lookup GetOperationName also supplies condition attributes
 * to the individual converters and to the AML readers.
 */
using System;
using System.Collections.Generic;
using Aras.Client.Controls;

namespace Converter.AdvancedMode
{
	internal class AdvancedModeCriteriaConverter
	{
		private IOperationConverterFactory factory = new OperationConverterFactory();

		/// <summary>
		/// For example, Operation.Gt goes to the cached constant converter and Operation.Like to
		/// the grammar-based sets converter.
		/// </summary>
		public string ToAml(string criteria, Operation operation, string nodeName)
		{
			IOperationConverter cvtr = factory.CreateOperationConverter(operation);
			return cvtr.ToAml(criteria, operation, nodeName);
		}

		internal static Dictionary<string, Operation> Operations
		{
			get { return operationList; }
		}

		internal static string GetOperationName(Operation operation)
		{
			foreach (KeyValuePair<string, Operation> item in Operations)
				if (item.Value == operation)
					return item.Key;

			// Reached for any value outside the twelve table entries.
			throw new ArgumentException("Ivalid argument", "operation");
		}
		private static Dictionary<string, Operation> InitializeOperationList()
		{
			Dictionary<string, Operation> result = new Dictionary<string, Operation>();
			result.Add("eq", Operation.Eq);
			result.Add("ne", Operation.Ne);
			result.Add("like", Operation.Like);
			result.Add("not like", Operation.NotLike);
			result.Add("is null", Operation.Null);
			result.Add("is not null", Operation.NotNull);
			result.Add("between", Operation.Between);
			result.Add("not between", Operation.NotBetween);
			result.Add("lt", Operation.Lt);
			result.Add("le", Operation.Le);
			result.Add("gt", Operation.Gt);
			result.Add("ge", Operation.Ge);
			return result;
		}
		
		private static Dictionary<string, Operation> operationList = InitializeOperationList();
	}
}
