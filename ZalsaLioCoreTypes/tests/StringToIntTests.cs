/*
 * Checks that ToInt returns the fallback 7 for "1.5" and the parsed value for "42".
 */
using Xunit;
using ZalsaLio.Core.Types.Extensions.String.ToInt;

namespace ZalsaLio.Core.Types.Tests
{
    public class StringToIntTests
    {
        [Fact]
        public void FallsBackWhenTextIsNotAnInteger()
        {
            Assert.Equal(7, "1.5".ToInt(7));
            Assert.Equal(42, "42".ToInt(7));
        }
    }
}
