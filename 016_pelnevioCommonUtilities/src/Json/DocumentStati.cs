/*
 * Document status flags; each value is a separate bit, so statuses combine, e.g. Hidden | Trashed
 * = 12.
 */
using System;

namespace pelnevio.Common.Utilities.Json {
    [Flags]
    public enum DocumentStati {
        Undefined = 0,
        Current = 1,
        Outdated = 2,
        Hidden = 4,
        Trashed = 8,
        Draft = 16,
        Archived = 32,
        ToDelete = 64
    }
}
