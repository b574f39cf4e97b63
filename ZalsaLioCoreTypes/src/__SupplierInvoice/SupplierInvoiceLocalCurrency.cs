using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace ZalsaLio.Core.Types.__SupplierInvoice;

/// <summary>
/// Local-currency conversion settings for imported supplier invoices.
/// </summary>
public sealed class SupplierInvoiceLocalCurrencySettings
{
	/// <summary>
	/// Off still resolves its local currency to DefaultLocalCurrency, so IsForeign behaves normally
	/// on it while Converts always returns false.
	/// </summary>
	public static readonly SupplierInvoiceLocalCurrencySettings Off = new SupplierInvoiceLocalCurrencySettings(false, null);

	public SupplierInvoiceLocalCurrencySettings(bool enabled, string localCurrency)
	{
		Enabled = enabled;
		// A null or blank code falls back to DefaultLocalCurrency. Any other code is trimmed,
		// which lets IsForeign compare it with trimmed input.
		LocalCurrency = string.IsNullOrWhiteSpace(localCurrency) ? ImportedSupplierInvoiceLocalCurrency.DefaultLocalCurrency : localCurrency.Trim();
	}

	/// <summary>
	/// True when conversion is enabled in settings.
	/// </summary>
	public bool Enabled { get; }

	/// <summary>
	/// The company's local currency code.
	/// </summary>
	public string LocalCurrency { get; }

	/// <summary>
	/// Whether rows should be converted for an invoice currency.
	/// </summary>
	/// <param name="invoiceCurrency">The invoice currency code.</param>
	/// <returns>True when enabled and the currency is foreign.</returns>
	public bool Converts(string invoiceCurrency)
	{
		return Enabled && IsForeign(invoiceCurrency);
	}

	/// <summary>
	/// Whether an invoice currency is foreign relative to local currency.
	/// </summary>
	/// <param name="invoiceCurrency">The invoice currency code.</param>
	/// <returns>True for a non-empty, non-local currency code.</returns>
	public bool IsForeign(string invoiceCurrency)
	{
		// A null, empty or whitespace-only code never counts as foreign, so such invoices are not
		// converted. The comparison ignores case and surrounding spaces, so " sek " matches "SEK".
		return !string.IsNullOrWhiteSpace(invoiceCurrency) && !string.Equals(invoiceCurrency.Trim(), LocalCurrency, StringComparison.OrdinalIgnoreCase);
	}
}

/// <summary>
/// Conversion math and the raw settings query for
/// supplier invoice local currency.
/// </summary>
public static class ImportedSupplierInvoiceLocalCurrency
{
	/// <summary>
	/// Local currency used when metadata does not specify one.
	/// </summary>
	public const string DefaultLocalCurrency = "SEK";

	/// <summary>
	/// Two metadata rows read as enabled flag and
	/// local currency code.
	/// </summary>
	public const string SettingsSql =
		"select case when isnull((select top 1 ltrim(rtrim(convert(nvarchar(4000), str_value))) from meta_setting where str_property = 'supplierinvoice_local_currency'), '0') = '1' then 1 else 0 end as Enabled, isnull(nullif(ltrim(rtrim((select top 1 convert(nvarchar(50), str_value) from meta_setting where str_property = 'system_currency_code'))), ''), 'SEK') as LocalCurrency";

	/// <summary>
	/// Converts a foreign-currency amount to local currency, 2 decimals.
	/// </summary>
	/// <param name="amount">Amount in the foreign currency.</param>
	/// <param name="rate">Local currency per one foreign currency unit.</param>
	/// <returns>Rounded local-currency amount.</returns>
	public static decimal ToLocal(decimal amount, decimal rate)
	{
		// Rounds half away from zero, for both positive and negative amounts. Example: 12.345 ×
		// 10.5 = 129.6225, which gives 129.62; 0.005 × 1 gives 0.01 and -0.005 × 1 gives -0.01.
		return decimal.Round(amount * rate, 2, MidpointRounding.AwayFromZero);
	}

	/// <summary>
	/// Fortnox supplier invoice project sum — TotalSum, converted when a
	/// rate is given, plus SumAsItIs.
	/// </summary>
	/// <param name="totalSum">Invoice TotalSum (supplier currency).</param>
	/// <param name="sumAsItIs">Invoice SumAsItIs (local currency).</param>
	/// <param name="rate">Local per one supplier unit, or null when not converting.</param>
	/// <returns>Sum in local currency.</returns>
	public static decimal FortnoxProjectSum(decimal totalSum, decimal sumAsItIs, decimal? rate)
	{
		// Only TotalSum is converted; SumAsItIs is already local and is added as is. Example:
		// TotalSum 100 at rate 11.2 plus SumAsItIs 5 gives 1125.
		decimal converted = rate.HasValue ? ToLocal(totalSum, rate.Value) : totalSum;
		return converted + sumAsItIs;
	}

	/// <summary>
	/// One Fortnox supplier invoice row's amount: debit minus
	/// credit, taken from the foreign-currency columns when
	/// keeping the invoice currency, otherwise local.
	/// </summary>
	/// <param name="debit">Debit amount, as returned.</param>
	/// <param name="credit">Credit amount, as returned.</param>
	/// <param name="debitCurrency">DebitCurrency.</param>
	/// <param name="creditCurrency">CreditCurrency.</param>
	/// <param name="keepInvoiceCurrency">True to read converted rows.</param>
	/// <returns>The row amount, or null when the row has none.</returns>
	public static decimal? FortnoxRowAmount(string debit, string credit, string debitCurrency, string creditCurrency, bool keepInvoiceCurrency)
	{
		// When true, the DebitCurrency and CreditCurrency columns are read; otherwise the plain
		// debit and credit columns are read.
		return keepInvoiceCurrency ? Difference(debitCurrency, creditCurrency) : Difference(debit, credit);
	}

	/// <summary>
	/// Whether a Fortnox supplier invoice row's code marks a
	/// non-cost row — the invoice total, VAT and rounding.
	/// </summary>
	/// <param name="code">The Fortnox account code.</param>
	/// <returns>True for a non-cost row code.</returns>
	public static bool IsFortnoxNonCostRow(string code)
	{
		// A null or blank code is treated as a cost row.
		if (string.IsNullOrWhiteSpace(code))
		{
			return false;
		}

		// Matching ignores case and surrounding spaces, so " vat " is a non-cost row.
		switch (code.Trim().ToUpperInvariant())
		{
			case "TOT":
			case "VAT":
			case "ROV":
				return true;
		}

		return false;
	}

	private static decimal? Difference(string debit, string credit)
	{
		// A missing or unparseable side counts as zero.
		decimal debited = ParseFortnoxAmount(debit) ?? decimal.Zero;
		decimal credited = ParseFortnoxAmount(credit) ?? decimal.Zero;
		// Null is returned only when both sides are zero. A row whose debit and credit cancel out
		// also gives null, while debit 5 and credit 2 gives 3.
		return debited == decimal.Zero && credited == decimal.Zero ? (decimal?)null : debited - credited;
	}

	/// <summary>
	/// Parses an invariant-culture Fortnox amount.
	/// </summary>
	/// <param name="amount">The raw amount text.</param>
	/// <returns>Parsed value, or null when absent or unparseable.</returns>
	public static decimal? ParseFortnoxAmount(string amount)
	{
		if (string.IsNullOrWhiteSpace(amount))
		{
			return null;
		}

		// The text may only have a sign, one "." and surrounding spaces. "1,234.50" and "1e3" give
		// null, and " -12.50 " gives -12.50.
		return decimal.TryParse(amount, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, out decimal value) ? value : (decimal?)null;
	}

	/// <summary>
	/// Converts an amount taken in a foreign currency to local, or
	/// returns the amount unchanged when there is no amount or no rate.
	/// </summary>
	/// <param name="amount">Foreign-currency amount, or null.</param>
	/// <param name="rate">Local per foreign, or null.</param>
	/// <returns>Local amount, or the given amount when amount or rate is missing.</returns>
	public static decimal? ToLocalOrSame(decimal? amount, decimal? rate)
	{
		// With no rate, the amount stays in its original currency.
		return amount.HasValue && rate.HasValue ? ToLocal(amount.Value, rate.Value) : amount;
	}
}

/// <summary>
/// Project economy sum of one supplier invoice during the
/// local-currency conversion update.
/// </summary>
public static class ImportedSupplierInvoiceProjectSum
{
	/// <summary>
	/// Returns the project economy sum of one summed row set, rounded
	/// to two decimals and negated for credited rows.
	/// </summary>
	/// <param name="sum">Sum of the amounts of the invoice's rows of
	/// this kind.</param>
	/// <param name="credit">True when the rows are credited.</param>
	/// <returns>The project economy sum, rounded.</returns>
	public static decimal FromRows(double sum, bool credit)
	{
		// Rounds before negating, so a sum of 12.345 on credited rows gives -12.35.
		// Convert.ToDecimal throws OverflowException for NaN, infinity or values outside the
		// decimal range.
		decimal total = decimal.Round(Convert.ToDecimal(sum), 2, MidpointRounding.AwayFromZero);
		return credit ? -total : total;
	}
}

/// <summary>
/// One row of an invoice, in both currencies.
/// </summary>
public sealed class SupplierInvoiceLocalCurrencyLine
{
	/// <summary>
	/// Creates a row.
	/// </summary>
	/// <param name="domestic">Value in the local currency.</param>
	/// <param name="currency">Value in the invoice currency.</param>
	public SupplierInvoiceLocalCurrencyLine(decimal domestic, decimal currency)
	{
		Domestic = domestic;
		Currency = currency;
	}

	/// <summary>
	/// Value of the row in the local currency.
	/// </summary>
	public decimal Domestic { get; }

	/// <summary>
	/// Value of the row in the invoice currency.
	/// </summary>
	public decimal Currency { get; }
}

/// <summary>
/// A chosen conversion rate and where it came from.
/// </summary>
public sealed class SupplierInvoiceLocalCurrencyRateSelection
{
	/// <summary>
	/// Creates a selection.
	/// </summary>
	/// <param name="rate">Rate of local per invoice unit.</param>
	/// <param name="source">Which quantity the rate was derived from.</param>
	public SupplierInvoiceLocalCurrencyRateSelection(decimal? rate, string source)
	{
		Rate = rate;
		Source = source;
	}

	/// <summary>
	/// Rate of local per invoice currency, or null when none applies.
	/// </summary>
	public decimal? Rate { get; }

	/// <summary>
	/// "head" or "rows", or "none" when no rate applies.
	/// </summary>
	public string Source { get; }
}

/// <summary>
/// Selection of the rate an imported supplier invoice is converted
/// with when its local-currency conversion is on: the rate recorded
/// in the invoice head, or a rate derived from the invoice's rows.
/// </summary>
public static class SupplierInvoiceLocalCurrencyRate
{
	/// <summary>
	/// Source name for the invoice's own rate.
	/// </summary>
	public const string SourceHead = "head";

	/// <summary>
	/// Source name for a rate inverted from the rows.
	/// </summary>
	public const string SourceRows = "rows";

	/// <summary>
	/// Source name when no rate applies.
	/// </summary>
	public const string SourceNone = "none";
	/// <summary>
	/// Decimals a rate is rounded to.
	/// </summary>
	private const int RateDecimals = 10;

	/// <summary>
	/// How far apart the head rate times the summed invoice-currency
	/// amount and the summed local amount can be, per applying row of
	/// the invoice, before the two are considered to disagree.
	/// </summary>
	private static readonly decimal ToleranceForEachLine = 0.01m;

	/// <summary>
	/// Head rate divided by the rate unit.
	/// </summary>
	/// <param name="rate">The recorded rate.</param>
	/// <param name="unit">The recorded rate unit, taken as one when absent.</param>
	/// <returns>Rate of local per one invoice unit, or null when the rate is missing or not positive, or the unit is not positive.</returns>
	public static decimal? FromRateAndUnit(decimal? rate, decimal? unit)
	{
		// A missing, zero or negative rate yields null.
		if (!rate.HasValue || rate.Value <= 0m)
		{
			return null;
		}

		// With no unit the rate is taken per one unit. Example: rate 112.5 per unit 100 gives
		// 1.125.
		decimal denominator = (unit ?? 1m);
		// A zero or negative unit yields null. The result is rounded to RateDecimals places.
		return denominator <= 0m ? (decimal?)null : decimal.Round(rate.Value / denominator, RateDecimals);
	}

	/// <summary>
	/// Invoice currency in local currency, derived from the invoice's
	/// own rows: the summed local amounts over the summed
	/// invoice-currency amounts, both taken absolute. A row only enters
	/// the rate when it has an invoice-currency amount and its local and
	/// invoice-currency amounts share a sign.
	/// </summary>
	/// <param name="lines">The invoice's rows.</param>
	/// <returns>Rate of local per one invoice unit, or null when the
	/// rows carry no amounts to measure it from.</returns>
	public static decimal? FromAmounts(IEnumerable<SupplierInvoiceLocalCurrencyLine> lines)
	{
		// Rows with a zero invoice amount, or with local and invoice amounts of opposite sign, are
		// left out. Example: rows (1120, 100) and (-560, -50) give 1680 / 150 = 11.2.
		List<SupplierInvoiceLocalCurrencyLine> applied = LinesThatApply(lines);
		decimal invoiceUnits = applied.Sum(line => Math.Abs(line.Currency));
		decimal local = applied.Sum(line => Math.Abs(line.Domestic));
		return invoiceUnits <= 0m || local <= 0m ? (decimal?)null : decimal.Round(local / invoiceUnits, RateDecimals);
	}

	/// <summary>
	/// The rate an imported invoice is converted with.
	///
	/// The head rate is kept when it is usable and, applied to the
	/// rows' invoice-currency sum, lands within a cent a row of their
	/// local sum. Otherwise the rate the rows carry is taken. When only
	/// one of the two is usable, that one is taken.
	/// </summary>
	/// <param name="headRate">The rate recorded in the invoice head, or null.</param>
	/// <param name="lines">The invoice's rows.</param>
	/// <returns>The selection, with "none" when neither is usable.</returns>
	public static SupplierInvoiceLocalCurrencyRateSelection Select(decimal? headRate, IEnumerable<SupplierInvoiceLocalCurrencyLine> lines)
	{
		List<SupplierInvoiceLocalCurrencyLine> applied = LinesThatApply(lines);
		decimal? rows = FromAmounts(applied);
		// The head rate is not divided by a unit here, so headRate must already be per one invoice
		// unit, as FromRateAndUnit returns it. A zero or negative value counts as absent.
		decimal? head = headRate is > 0m ? decimal.Round(headRate.Value, RateDecimals) : (decimal?)null;

		if (!head.HasValue)
		{
			return rows.HasValue ? new SupplierInvoiceLocalCurrencyRateSelection(rows, SourceRows) : new SupplierInvoiceLocalCurrencyRateSelection(null, SourceNone);
		}

		if (!rows.HasValue)
		{
			return new SupplierInvoiceLocalCurrencyRateSelection(head, SourceHead);
		}

		decimal invoiceUnits = applied.Sum(line => Math.Abs(line.Currency));
		decimal local = applied.Sum(line => Math.Abs(line.Domestic));
		// The tolerance is 0.01 per applying row, and never less than 0.01. Example: with 3 rows
		// it is 0.03, so a head rate of 11.2 on 150 units (1680) against a local sum of 1680.02
		// keeps the head rate.
		decimal tolerance = Math.Max(ToleranceForEachLine, ToleranceForEachLine * applied.Count);
		return Math.Abs((head.Value * invoiceUnits) - local) <= tolerance
			? new SupplierInvoiceLocalCurrencyRateSelection(head, SourceHead)
			: new SupplierInvoiceLocalCurrencyRateSelection(rows, SourceRows);
	}

	private static List<SupplierInvoiceLocalCurrencyLine> LinesThatApply(IEnumerable<SupplierInvoiceLocalCurrencyLine> lines)
	{
		// A null list and null rows are skipped. A row with a zero local amount but a non-zero
		// invoice amount has mismatched signs, so it drops out.
		return (lines ?? Enumerable.Empty<SupplierInvoiceLocalCurrencyLine>()).Where(line => line != null && line.Currency != 0m && Math.Sign(line.Domestic) == Math.Sign(line.Currency)).ToList();
	}
}
