/*
 * An MvvmLight ObservableObject subclass that adds only a private static class logger.
 */
using GalaSoft.MvvmLight;
using pelnevio.Common.Logging;

namespace pelnevio.Common.Utilities
{
    public class NavigatorBase : ObservableObject
    {
        private static LogService log = new LogService(NLog.LogManager.GetCurrentClassLogger());
    }
}
