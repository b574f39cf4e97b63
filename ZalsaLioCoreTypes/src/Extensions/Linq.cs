/*
 * Extension methods that report whether a sequence has no elements, or none matching a predicate.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.Core.Types.Extensions
{
	public static class Linq
	{
		#region None

		public static bool None<TSource>(this IEnumerable<TSource> source)
		{
			// A null source counts as empty, so both overloads return true instead of throwing.
			if (source == null)
				return true;

			return !Enumerable.Any<TSource>(source);
		}

		public static bool None<TSource>(this IEnumerable<TSource> source, Func<TSource, bool> predicate)
		{
			if (source == null)
				return true;

			return !Enumerable.Any<TSource>(source, predicate);
		}

		#endregion
	}
}
