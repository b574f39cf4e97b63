using System;
using System.Threading;

namespace ZalsaLio.Core.Types.Extensions.Object.ToSafeValue
{
	public static class ObjectToSafeValue
	{
		/// <summary>
		/// Changes the type of an object to the given type, but double,
		/// float and decimal will be converted to a value across all
		/// cultures. This means that 2,98 as a double, float or decimal is
		/// equal to 2.98. This is needed as Datasets deliver csv values in
		/// the correct culture but not parsed correct.
		/// 
		/// example: (double) 2,98 will be cast to 2.98, so it will be
		/// equal for all translators
		/// </summary>
		/// <param name="value">the object that should be converted</param>
		/// <param name="type">the type the object should be converted into</param>
		/// <returns></returns>
		public static object ToSafeValue(this object value, Type type)
		{
			var actualType = Nullable.GetUnderlyingType(type) ?? type;

			if (value != null)
			{
				if (actualType == typeof(Double) || actualType == typeof(Double?) || actualType == typeof(float) || actualType == typeof(float?) || actualType == typeof(decimal) || actualType == typeof(decimal?))
				{
					// Every separator in the text is swapped, thousands separators included. Under
					// a "." culture "2,98" becomes "2.98", and "1,234.5" becomes "1.234.5".
					switch (Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator)
					{
						case ".":
							value = value.ToString().Replace(',', '.');
							break;

						case ",":
							value = value.ToString().Replace('.', ',');
							break;
					}
				}
			}

			// ChangeType uses the current culture and throws when the value cannot be converted. A
			// null value returns null.
			if (value != null)
				return Convert.ChangeType(value, actualType);

			return null;
		}
	}
}
