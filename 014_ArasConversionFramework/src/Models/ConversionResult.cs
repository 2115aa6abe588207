/*
 * Carries the outcome of an asynchronous conversion, either the per-file results or the exception
 * that ended it; reading the results rethrows that exception.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.CodeAnalysis;
using Aras.ConversionFramework.Converter;

namespace Aras.ConversionFramework.Models {
	public class ConversionResult {
		private readonly List<FileConversionResult> _resultList;
		private readonly Exception _innerException;

		private ConversionResult() {
			_resultList = new List<FileConversionResult>();
		}
		public ConversionResult(IEnumerable<FileConversionResult> result) : this() {
			_resultList.AddRange(result);
		}
		public ConversionResult(Exception ex) : this() {
			_innerException = ex;
		}

		/// <summary>
		/// When Error is set, this throws TargetInvocationException wrapping it. Otherwise it
		/// returns a read-only view over the stored list, so callers cannot add or remove entries.
		/// </summary>
		public ReadOnlyCollection<FileConversionResult> Result {
			get {
				RaiseExceptionIfNecessary();
				return new ReadOnlyCollection<FileConversionResult>(_resultList);
			}
		}

		public Exception Error {
			get { return _innerException; }
		}

		private void RaiseExceptionIfNecessary() {
			if (Error != null) {
				throw new System.Reflection.TargetInvocationException("The Error property has been set by the asynchronous operation", Error);
			}
		}
	}
}
