/*
 * Lists date granularities like AgeResolutions, plus a leading Exact member labelled "Wie
 * eingegeben"; every member has a German Description label.
 */
using System.ComponentModel;

namespace pelnevio.Common.Utilities
{
	public enum DateResolutions
	{
		[Description("Wie eingegeben")]
		Exact,
		[Description("Sekunden")]
		Second,
		[Description("Minuten")]
		Minute,
		[Description("Stunden")]
		Hour,
		[Description("Tage")]
		Day,
		[Description("Wochen")]
		Week,
		[Description("Monate")]
		Month,
		[Description("Quartale")]
		Quarter,
		[Description("Jahre")]
		Year
	}
}
