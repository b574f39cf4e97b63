/*
 * Looks up a supplier's bankgiro and postgiro values. Each name is translated through a configured
 * mapping to a payment method description, and the value of the detail with that description is
 * returned.
 */
namespace ZalsaLio.ExternalSync.VismaNet;

using System.Collections.Generic;
using System.Linq;

using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

public class PaymentMethods
{
    private readonly IDictionary<string, string> _specifiedPaymentMethods;

    private readonly SupplierPaymentMethodDetail[] _paymentMethods;

    public PaymentMethods(IDictionary<string, string> specifiedPaymentMethods, SupplierPaymentMethodDetail[] paymentMethods)
    {
        _specifiedPaymentMethods = specifiedPaymentMethods;

        _paymentMethods = paymentMethods;
    }

    public string BankgiroNumber => this.GetPaymentValueByName("Bankgiro");

    public string PostgiroNumber => this.GetPaymentValueByName("Postgiro");


    /// <summary>
    /// Returns an empty string when no mappings exist, when the detail array is null, or when no
    /// detail has the mapped description.
    /// </summary>
    private string GetPaymentValueByName(string paymentMethod)
    {
        if (_specifiedPaymentMethods.Count == 0)
        {
            return string.Empty;
        }

        var paymentMethodMapping = _specifiedPaymentMethods.FirstOrDefault(kvp => kvp.Key == paymentMethod).Value;

        return _paymentMethods?.FirstOrDefault(s => s.paymentMethodDetailDescription == paymentMethodMapping)?.paymentMethodDetailValue ?? string.Empty;
    }
}
