/*
 * Checks by reflection that a type has a public Validate(string) method returning string and wraps
 * that method in a LicenseManagerWrapper; any other type throws NotSupportedException.
 */
using System;
using System.Reflection;
using System.Diagnostics.CodeAnalysis;

namespace Aras.Server.Licensing
{
	internal sealed class LicenseManagerFactory
	{
		/// <summary>
		/// Private, so the class is used only through CreateInstance.
		/// </summary>
		private LicenseManagerFactory()
		{
		}

		[SuppressMessage("Microsoft.Reliability", "CA2000:Dispose objects before losing scope")]
		internal static ILicenseManager CreateInstance(Type type)
		{
			MethodInfo validateMethod = type.GetMethod("Validate", new[] { typeof(string) });
			//проверяем на null, как требует документация
			if (validateMethod == null || !ReferenceEquals(validateMethod.ReturnType, typeof(string)))
			{
				throw new NotSupportedException(
					"Type " + type.FullName + " doesn't implement string Validate(string license) method.");
			}

			return new LicenseManagerWrapper(validateMethod);
		}
	}
}
