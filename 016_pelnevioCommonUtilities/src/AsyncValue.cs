/*
 * An object-typed async value that hands its loader, saver and auto-load and auto-save flags to
 * the base, and also stores a formatter and an optional dirty callback.
 */
namespace pelnevio.Common.Utilities
{
    public class AsyncValue : NewAsyncValueBase<object>
    {
        #region Konstruktor

        /// <summary>
        /// Only a getter is passed here, so this constructor leaves the formatter and dirty
        /// callback unset.
        /// </summary>
        public AsyncValue(GetValueAsyncDelegate getValue) : base(getValue)
        {
        }

        public AsyncValue(GetValueAsyncDelegate getValue, SetValueAsyncDelegate setValue, bool isAutoLoading, bool isAutoSaving, FormatterAsyncDelegate formatter) : base(getValue, setValue, isAutoLoading, isAutoSaving)
        {
            _FormatValue = formatter;
        }

        public AsyncValue(GetValueAsyncDelegate getValue, SetValueAsyncDelegate setValue, bool isAutoLoading, bool isAutoSaving, FormatterAsyncDelegate formatter, OnDirtyDelegate onDirty) : base(getValue, setValue, isAutoLoading, isAutoSaving)
        {
            _OnDirty = onDirty;
            _FormatValue = formatter;
        }
        #endregion
    }
}
