using System;
using System.Reflection;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using System.ServiceModel.Dispatcher;
using System.Threading.Tasks;

namespace RallaVik.DMF.ServiceProxy
{
    /// <summary>
    /// Mono's WCF treats an operation returning Task or Task&lt;T&gt; as a plain synchronous one: the host
    /// serialises the Task object itself and the client never completes. Under Mono the contract's
    /// Task operations are therefore carried as their result type: the host waits for the task and
    /// sends its result, the client wraps the received result in a completed task.
    /// </summary>
    internal class MonoTaskOperationBehavior : IOperationBehavior
    {
        private readonly Type _taskType;

        private MonoTaskOperationBehavior(Type taskType)
        {
            _taskType = taskType;
        }

        public static void Apply(ContractDescription contract)
        {
            // First: its behaviour sets the client formatter that TaskResultFormatter wraps.
            MonoKnownTypesBehavior.Apply(contract);
            foreach (OperationDescription op in contract.Operations)
            {
                Type returnType = op.SyncMethod?.ReturnType;
                if (returnType == null || !typeof(Task).IsAssignableFrom(returnType) || op.Behaviors.Find<MonoTaskOperationBehavior>() != null)
                    continue;

                if (op.Messages.Count > 1)
                    op.Messages[1].Body.ReturnValue.Type = returnType.IsGenericType ? returnType.GetGenericArguments()[0] : typeof(void);
                op.Behaviors.Add(new MonoTaskOperationBehavior(returnType));
            }
        }

        public void ApplyClientBehavior(OperationDescription operationDescription, ClientOperation clientOperation)
        {
            clientOperation.Formatter = new TaskResultFormatter(clientOperation.Formatter, _taskType);
        }

        public void ApplyDispatchBehavior(OperationDescription operationDescription, DispatchOperation dispatchOperation)
        {
            dispatchOperation.Invoker = new TaskWaitingInvoker(dispatchOperation.Invoker);
        }

        public void AddBindingParameters(OperationDescription operationDescription, BindingParameterCollection bindingParameters) { }

        public void Validate(OperationDescription operationDescription) { }

        private class TaskResultFormatter : IClientMessageFormatter
        {
            private readonly IClientMessageFormatter _inner;
            private readonly Type _taskType;

            public TaskResultFormatter(IClientMessageFormatter inner, Type taskType)
            {
                _inner = inner;
                _taskType = taskType;
            }

            public Message SerializeRequest(MessageVersion messageVersion, object[] parameters) => _inner.SerializeRequest(messageVersion, parameters);

            public object DeserializeReply(Message message, object[] parameters)
            {
                object result = _inner.DeserializeReply(message, parameters);
                if (!_taskType.IsGenericType)
                    return Task.CompletedTask;
                return typeof(Task).GetMethod(nameof(Task.FromResult)).MakeGenericMethod(_taskType.GetGenericArguments()[0]).Invoke(null, new[] { result });
            }
        }

        private class TaskWaitingInvoker : IOperationInvoker
        {
            private readonly IOperationInvoker _inner;

            public TaskWaitingInvoker(IOperationInvoker inner)
            {
                _inner = inner;
            }

            public bool IsSynchronous => true;

            public object[] AllocateInputs() => _inner.AllocateInputs();

            public object Invoke(object instance, object[] inputs, out object[] outputs)
            {
                var task = (Task)_inner.Invoke(instance, inputs, out outputs);
                // Mono's dispatcher makes a fault only of a TargetInvocationException (as its own invoker throws); others drop the reply.
                try { task.GetAwaiter().GetResult(); } catch (Exception e) { throw new TargetInvocationException(e); }
                return task.GetType().IsGenericType ? task.GetType().GetProperty("Result").GetValue(task) : null;
            }

            public IAsyncResult InvokeBegin(object instance, object[] inputs, AsyncCallback callback, object state) => _inner.InvokeBegin(instance, inputs, callback, state);

            public object InvokeEnd(object instance, out object[] outputs, IAsyncResult result) => _inner.InvokeEnd(instance, out outputs, result);
        }
    }
}
