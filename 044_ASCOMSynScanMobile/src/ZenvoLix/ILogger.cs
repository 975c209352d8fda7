namespace ZenvoLix
{
    public interface ILogger
    {
        bool Enabled { get; }

        /// <summary>
        /// message is a composite format string for args.
        /// </summary>
        void Log( string message, params object[] args );
    }
}
