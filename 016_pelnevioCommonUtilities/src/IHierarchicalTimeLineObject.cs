/*
 * Extends a hierarchical object with a label, a background color, settable begin and end dates,
 * and child items of the same type.
 */
using System;
using System.Collections.Generic;

namespace pelnevio.Common.Utilities
{
	public interface IHierarchicalTimeLineObject : IHierarchicalObject
	{
		string BGColor { get; }
		string Label { get; }

	    DateTime BeginDate { get; set; }
		DateTime EndDate { get; set; }

		IEnumerable<IHierarchicalTimeLineObject> Items { get; }
	}
}
