/*
 * Wraps a value with a flag saying whether it should override an existing value. Each typed
 * subclass sets the flag to true, while UnusedAdapterField sets it to false with the type's
 * default value.
 */
namespace ZalsaLio.Core.Types.__Salesman.AdpaterFields
{
	public abstract class BaseAdapterField<T> : IAdapterField<T>
	{
		/// <summary>
		/// Both properties are get-only, so a field cannot change once constructed.
		/// </summary>
		public T Value { get; }
		public bool ShouldOverride { get; }

		protected BaseAdapterField(bool shouldOverride, T value)
		{
			ShouldOverride = shouldOverride;
			Value = value;
		}
	}

	public class DoubleAdapterField : BaseAdapterField<double>
	{
		public DoubleAdapterField(double value) : base(true, value)
		{
		}
	}

	public class DecimalAdapterField : BaseAdapterField<decimal>
	{
		public DecimalAdapterField(decimal value) : base(true, value)
		{
		}
	}

	public class StringAdapterField : BaseAdapterField<string>
	{
		public StringAdapterField(string value) : base(true, value)
		{
		}
	}

	public class IntAdapterField : BaseAdapterField<int>
	{
		public IntAdapterField(int value) : base(true, value)
		{
		}
	}

	public class NullableIntAdapterField : BaseAdapterField<int?>
	{
		public NullableIntAdapterField(int? value) : base(true, value)
		{
		}
	}

	/// <summary>
	/// Marks a field to leave untouched: ShouldOverride is false and Value is default(T), such as 0
	/// for int or null for string.
	/// </summary>
	public class UnusedAdapterField<T> : BaseAdapterField<T>
	{
		public UnusedAdapterField() : base(false, default(T))
		{
		}
	}
}
