using System;
using System.Threading.Tasks;

namespace Pelvera.SPInsight.Utilities
{
    /// <summary>
    /// Runs an operation of a managed object (Provisioner, ManageFarm) and keeps its outcome: the
    /// result of a success, or the failure in ExceptionHandlerResult. IfFail and IfSuccess run the
    /// handler that matches the outcome.
    /// </summary>
    public class ManagedObjectOperation
    {
        private Task<object> operationResult = Task.FromResult<object>(null);

        public ExceptionHandlerResult ExceptionHandlerResult { get; private set; }

        public ManagedObjectOperation()
        {
            ExceptionHandlerResult = new ExceptionHandlerResult();
        }

        /// <summary>Creates the managed object, whose operations report to this instance.</summary>
        public T CreateManageObject<T>() where T : ManagedObject, new()
        {
            T managedObject = new T();
            managedObject.Operation = this;
            return managedObject;
        }

        /// <summary>The result of the last operation that succeeded.</summary>
        public Task<object> OperationResult()
        {
            return operationResult;
        }

        /// <summary>Runs the work and keeps its result or its failure.</summary>
        internal ManagedObjectOperation Run(Func<object> work)
        {
            try
            {
                ExceptionHandlerResult.Exception = null;
                operationResult = Task.FromResult(work());
            }
            catch (Exception ex)
            {
                ExceptionHandlerResult.Exception = ex;
                ExceptionHandlerResult.ExceptionMessage = ex.Message;
            }
            return this;
        }

        public ManagedObjectOperation IfFail(Action<Exception> handler)
        {
            if (ExceptionHandlerResult.Exception != null)
            {
                handler(ExceptionHandlerResult.Exception);
            }
            return this;
        }

        public ManagedObjectOperation IfSuccess(Action<object> handler)
        {
            if (ExceptionHandlerResult.Exception == null)
            {
                handler(operationResult.Result);
            }
            return this;
        }
    }

    /// <summary>
    /// An object whose operations run through a ManagedObjectOperation.
    /// </summary>
    public abstract class ManagedObject
    {
        internal ManagedObjectOperation Operation { get; set; }
    }
}
