// Stand-in for Xceed DataGrid for WPF (Xceed.Wpf.DataGrid.Stats): compile-level replacement, called members only.
using System;
using System.Globalization;

namespace Xceed.Wpf.DataGrid.Stats
{
    public class StatResult
    {
        public StatResult(object value)
        {
            Value = value;
        }

        public object Value { get; }
    }

    /// <summary>A statistic over the SourcePropertyName values of a group, published as ResultPropertyName.</summary>
    public abstract class StatFunction
    {
        protected StatFunction() { }

        protected StatFunction(string resultPropertyName, string sourcePropertyName)
        {
            ResultPropertyName = resultPropertyName;
            SourcePropertyName = sourcePropertyName;
        }

        public string ResultPropertyName { get; set; }
        public string SourcePropertyName { get; set; }

        protected virtual bool RequiresAccumulation => true;

        protected abstract void Reset();
        protected abstract void Accumulate(object[] values);
        protected abstract StatResult GetResult();
    }

    /// <summary>Adds up the numeric values; others are skipped.</summary>
    public class SumFunction : StatFunction
    {
        private double _sum;

        public SumFunction() { }

        public SumFunction(string resultPropertyName, string sourcePropertyName) : base(resultPropertyName, sourcePropertyName) { }

        protected override void Reset()
        {
            _sum = 0;
        }

        protected override void Accumulate(object[] values)
        {
            foreach (var value in values)
            {
                switch (value)
                {
                    case null:
                    case string _:
                    case bool _:
                    case DateTime _:
                        continue;
                    case IConvertible c when !(value is DBNull):
                        _sum += c.ToDouble(CultureInfo.InvariantCulture);
                        break;
                }
            }
        }

        protected override StatResult GetResult() => new StatResult(_sum);
    }
}
