/*
 * Accrual intervals whose numbers equal their length in months, so Quarterly is 3.
 */
namespace ZalsaLio.Core.Types.Enums;

public enum InvoiceAccrualInterval
{
	None = 0,
	Monthly = 1,
	BiMonthly = 2,
	Quarterly = 3,
	Semiannually = 6,
	Annualy = 12,
	Bimonthly = BiMonthly,
	Annually = Annualy
}
