using System;
using Xunit;

namespace pelnevio.Common.Utilities.Tests
{
    public class DateGroupingTests
    {
        [Fact]
        public void DatesReduceToTheStartAndLabelOfTheirPeriod()
        {
            var newYearsDay = new DateTime(2023, 1, 1, 17, 30, 0); // a Sunday

            Assert.Equal(new DateTime(2022, 12, 26), newYearsDay.ReduceTo(DateResolutions.Week));
            Assert.Equal("KW 52 2022", newYearsDay.FormatTo(DateResolutions.Week));
            Assert.Equal(new DateTime(2023, 4, 1), new DateTime(2023, 6, 30).ReduceTo(DateResolutions.Quarter));
            Assert.Equal("Q2 2023", new DateTime(2023, 6, 30).FormatTo(DateResolutions.Quarter));
            Assert.Equal("März 2023", new DateTime(2023, 3, 9).FormatTo(DateResolutions.Month));
        }
    }
}
