using System;
using System.Windows;

namespace Pelvera.SPInsight.Utilities
{
    /// <summary>
    /// Hands the failure of a managed operation to the application's dispatcher, whose
    /// UnhandledException handler shows it.
    /// </summary>
    public partial class ExceptionManager
    {
        public void ReThrowException(ExceptionHandlerResult result)
        {
            Exception failure = new ApplicationException(result.ExceptionMessage, result.Exception);
            Application.Current.Dispatcher.BeginInvoke(new Action(() => { throw failure; }));
        }
    }
}
