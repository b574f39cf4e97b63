/*
 * Appends an item to a list, skipping null items; value types are always added.
 */
using System.Collections.Generic;

namespace ZalsaLio.Core.Types.Extensions.List.AddIfNotNull
{
	public static class ListAddIfNotNull
	{
		public static void AddIfNotNull<T>(this List<T> list, T obj)
		{
			if (obj == null)
				return;

			list.Add(obj);
		}
	}
}
