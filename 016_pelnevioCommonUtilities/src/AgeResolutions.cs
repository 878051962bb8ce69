/*
 * Enumerates time units from second up to year, each with a German display label in its
 * Description attribute.
 */
using System.ComponentModel;

namespace pelnevio.Common.Utilities
{
	public enum AgeResolutions
	{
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
