/*
 * A RelayCommand that logs a debug message on every Execute and then calls the stored action with
 * the parameter directly, without calling the base class Execute.
 */
using CosmosDBResources;
using GalaSoft.MvvmLight.CommandWpf;
using pelnevio.Common.Logging;
using Microsoft.ClearScript.V8;
using System;

namespace Scripting
{
    public class MyRelayCommand : RelayCommand<object>
    {
        private static readonly LogService log = new LogService(NLog.LogManager.GetCurrentClassLogger());
        private Action<object> _Action;

        public MyRelayCommand(Action<object> execute, bool keepTargetAlive = false) : base(execute, keepTargetAlive)
        {
            _Action = execute;
        }

        public override void Execute(object parameter)
        {
            log.Debug("Executing");
            _Action(parameter);
        }
    }
}
