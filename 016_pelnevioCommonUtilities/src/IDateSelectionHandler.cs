/*
 * Declares callbacks for a selected date or date range with a token, and for the visible date
 * span; the generic form adds overloads that take a contravariant typed token.
 */
using System;

namespace pelnevio.Common.Utilities
{
	public interface IDateSelectionHandler
	{
		bool Selected(System.DateTime selectedDate, object token);
		bool Selected(DateRange dateRange, object token);

		void Visible(System.DateTime lowestDate, System.DateTime highestDate);
	}

	public interface IDateSelectionHandler<in Token> : IDateSelectionHandler
	{
		bool Selected(System.DateTime selectedDate, Token token);
		bool Selected(DateRange dateRange, Token token);
	}
}
