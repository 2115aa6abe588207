using System;
using System.Collections.Generic;

namespace Aras.ConversionFramework.Converter
{
	/// <summary>
	/// Интерфейс предназначен для создания конверторов разных типов документов в различные форматы. 
	/// </summary>
	public interface IConverter : IDisposable
	{

		/// <summary>
		/// Основная логика конвертера
		/// </summary>
		IList<FileConversionResult> Convert(ConversionContext context);
	}
}
