/*
 * Defines a device link that handles connection control, a busy flag and position values. It also
 * runs commands either synchronously with typed replies or asynchronously with cancellation.
 */
namespace ASCOM.SestoSenso.Communications
{
    using System;
    using ASCOM.SestoSenso.Commands;

    internal interface ICommDevice : IDisposable
    {
        void Connect();

        void Disconnect();

        bool Connected { get; }
       
        bool CommandExecuting { get; }

        /// <summary>
        /// In ComPortDevice, only asynchronous commands update this value.
        /// </summary>
        int Position { get; }

        int MaxPosition { get; }

        void ExecuteCommandAsync(ICommand command);

        void CancelAsync();

        void ExecuteCommand(ICommand command);

        int ExecuteCommandReturnInt(ICommand command);

        string ExecuteCommandReturnString(ICommand command);

        decimal ExecuteCommandReturnDecimal(ICommand command);
    }
}
