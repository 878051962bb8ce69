namespace pelnevio.Common.Utilities
{
	/// <summary>
	/// Counter specialised to int.
	/// </summary>
	public class IntCounter : Counter<int>
	{
		/// <summary>
		/// Counts from first upwards in steps of step.
		/// </summary>
		public IntCounter(int first, int step) : base(i => i + step, first)
		{
		}
	}
}
