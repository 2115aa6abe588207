/*
 * Contract for creating the IOperationConverter that handles a given Advanced Mode Operation.
 */
using System;
using Aras.Client.Controls;

namespace Converter.AdvancedMode
{
	interface IOperationConverterFactory
	{
		IOperationConverter CreateOperationConverter(Operation operation);
	}
}
