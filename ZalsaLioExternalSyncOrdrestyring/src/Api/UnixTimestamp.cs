/*
 * Turns a UTC DateTime into whole Unix seconds for query filters, capping values above
 * int.MaxValue.
 */
using System;

namespace ZalsaLio.ExternalSync.Ordrestyring.Api
{
	public class UnixTimestamp
	{
		public static int Convert(DateTime fetchFrom)
		{
			TimeSpan t = fetchFrom - new DateTime(1970, 1, 1);
			
			if (t.TotalSeconds > int.MaxValue)
			{
				return int.MaxValue;
			}

			// The cast truncates toward zero, so 90.9 seconds past the epoch gives 90, and dates
			// before 1970 give negative values.
			return (int) t.TotalSeconds;
		}
	}
}
