// Stand-in for the Azure Service Bus client (Azure.Messaging.ServiceBus): ServiceBusClient and the
// message types the workers read, on the queue folders described in FilaLocal.cs.
using System;
using System.Threading;
using System.Threading.Tasks;

namespace Azure.Messaging.ServiceBus
{
    public class ServiceBusClient
    {
        private readonly string connectionString;

        public ServiceBusClient(string connectionString)
        {
            FilaLocal.Pasta(connectionString, "");
            this.connectionString = connectionString;
        }

        public ServiceBusProcessor CreateProcessor(string queueName, ServiceBusProcessorOptions options)
        {
            return new ServiceBusProcessor(FilaLocal.Pasta(connectionString, queueName), queueName, options ?? new ServiceBusProcessorOptions());
        }

        public Task DisposeAsync() => Task.CompletedTask;
    }

    /// <summary>
    /// Body is a string here, whereas the library's received message gives its body as BinaryData.
    /// </summary>
    public class ServiceBusReceivedMessage
    {
        internal ServiceBusReceivedMessage(string body, DateTimeOffset enqueuedTime, TimeSpan timeToLive)
        {
            Body = body;
            TimeToLive = timeToLive;
            ExpiresAt = timeToLive >= DateTimeOffset.MaxValue - enqueuedTime ? DateTimeOffset.MaxValue : enqueuedTime + timeToLive;
        }

        /// <summary>The text of the message file.</summary>
        public string Body { get; }
        public TimeSpan TimeToLive { get; }
        public DateTimeOffset ExpiresAt { get; }
    }

    public class ProcessMessageEventArgs
    {
        private readonly Action completar;

        internal ProcessMessageEventArgs(ServiceBusReceivedMessage message, Action completar, CancellationToken cancellationToken)
        {
            Message = message;
            this.completar = completar;
            CancellationToken = cancellationToken;
        }

        public ServiceBusReceivedMessage Message { get; }
        public CancellationToken CancellationToken { get; }

        /// <summary>Removes the message from the queue.</summary>
        public Task CompleteMessageAsync(ServiceBusReceivedMessage message, CancellationToken cancellationToken = default)
        {
            // The message argument is ignored here: this always completes the message these args
            // were built for, while the library completes the message that is passed in.
            completar();
            return Task.CompletedTask;
        }
    }

    public class ProcessErrorEventArgs
    {
        internal ProcessErrorEventArgs(Exception exception)
        {
            Exception = exception;
        }

        public Exception Exception { get; }
    }
}
