/*
 * Salesman fields that an adapter supplies, each wrapped in IAdapterField so that a value comes
 * with its own ShouldOverride flag; Company is the only int? field and all the others are strings.
 */
namespace ZalsaLio.Core.Types.__Salesman;

public interface ISalesmanAdapter
{
	public IAdapterField<string> Name               { get; }
	public IAdapterField<string> EmployeeNumber     { get; }
	public IAdapterField<string> Phone              { get; }
	public IAdapterField<string> Email              { get; }
	public IAdapterField<string> Username           { get; }
	public IAdapterField<string> Mobile             { get; }
	public IAdapterField<string> Supervisor         { get; }
	public IAdapterField<int?> Company              { get; }
	public IAdapterField<string> Group              { get; }
	public IAdapterField<string> SalaryType         { get; }
	public IAdapterField<string> Category           { get; }
	public IAdapterField<string> Custom1            { get; }
}

/// <summary>
/// Pairs a value with a ShouldOverride flag; T may be nullable, so Value can be null.
/// </summary>
public interface IAdapterField<T>
{
	bool ShouldOverride { get; }
	T    Value          { get; }
}
