namespace pelnevio.Common.Utilities
{
	/// <summary>
	/// Counter specialised to int.
	/// </summary>
	public class IntCounter : Counter<int>
	{
	}
}
