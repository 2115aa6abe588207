/*
 * Adapts a script function object to an AsyncCallback that calls the function by late binding.
 */
using System;
using System.Reflection;
using System.Globalization;


namespace Aras.Client.Controls
{
	internal class JavaScriptFunctionWrapper
	{
		private object function;
		public JavaScriptFunctionWrapper(Object function)
		{
			this.function = function;
		}

		public AsyncCallback Wrap()
		{
			return new AsyncCallback(this.CallbackMethod);
		}

		private void CallbackMethod(IAsyncResult ar)
		{
			// The script call method takes the this value first (null here), then the COM-wrapped
			// result as the function's argument.
			Object[] args = { null, new IAsyncResultComWrapper(ar) };
			function.GetType().InvokeMember("call", BindingFlags.InvokeMethod, null, function, args, CultureInfo.InvariantCulture);

		}
	}
}
