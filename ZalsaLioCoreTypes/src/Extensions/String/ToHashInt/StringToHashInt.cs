/*
 * Maps a string to an int by reading the first four bytes of the MD5 hash of its UTF-8 bytes.
 */
using System;
using System.Security.Cryptography;
using System.Text;

namespace ZalsaLio.Core.Types.Extensions.String.ToHashInt
{
	public static class StringToHashInt
	{
		public static int ToHashInt(this string input)
		{
			var md5 = MD5.Create();

			return BitConverter.ToInt32(md5.ComputeHash(Encoding.UTF8.GetBytes(input)), 0);
		}
	}
}
