/*
 * Marks relationships that have no related item; constructing one always throws
 * InvalidOperationException.
 */
using System;
using System.Diagnostics.CodeAnalysis;

namespace Aras.ConversionFramework.Models.DAL {
	[SuppressMessage("Microsoft.Performance", "CA1812:AvoidUninstantiatedInternalClasses")]
	internal class NoRelated : ItemContext {
		public NoRelated() {
			throw new InvalidOperationException("NoRelated relationship can't have related item");
		}
	}
}
