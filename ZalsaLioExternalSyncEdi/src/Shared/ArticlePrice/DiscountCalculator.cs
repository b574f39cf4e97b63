namespace ZalsaLio.ExternalSync.Edi.Shared.ArticlePrice
{
    /// <summary>
    /// Discounts (0.25 = 25 %) by discount code. A code without a discount keeps the gross price.
    /// </summary>
    public class DiscountCalculator
    {
        private readonly Dictionary<string, decimal> _discounts = new Dictionary<string, decimal>();

        public void Add(string code, decimal discount) => _discounts[code.Trim()] = discount;

        public decimal? GetPriceBuy(string code, decimal price)
            => _discounts.TryGetValue(code.Trim(), out var discount) ? Math.Round(price * (1 - discount), 2) : price;
    }

    public class UnknownFileFormatException : Exception
    {
    }
}
