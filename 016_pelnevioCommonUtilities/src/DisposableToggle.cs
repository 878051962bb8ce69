/*
 * Holds an IsActive flag that raises change notifications through MvvmLight's ObservableObject and
 * implements the standard dispose pattern.
 */
using GalaSoft.MvvmLight;
using System;
using System.Runtime.CompilerServices;

namespace pelnevio.Common.Utilities
{
    public class DisposableToggle : ObservableObject, IDisposable
    {
        private bool _IsActive = false;
        public DisposableToggle() { }


        public bool IsActive
        {
            get
            {
                return _IsActive;
            }
        }

        /// <summary>
        /// IsActive is read-only from outside; Set raises PropertyChanged only when the new value
        /// differs from the current one.
        /// </summary>
        private void SetActive(bool value)
        {
            Set(() => IsActive, ref _IsActive, value);
        }

        #region IDisposable Support
        private bool disposedValue;

        /// <summary>
        /// The disposedValue guard makes repeated Dispose calls do nothing further.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion

    }

}
