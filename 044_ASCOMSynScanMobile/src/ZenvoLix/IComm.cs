namespace ZenvoLix
{
    /// <summary>
    /// A link to one peer that carries one request and its reply at a time.
    /// </summary>
    public interface IComm
    {
        int ReadTimeoutMs { get; set; }

        /// <summary>
        /// Readies the link for a new request, dropping anything left over from earlier ones.
        /// </summary>
        void PrepareForConversation();

        void Write( byte[] bytes );

        /// <summary>
        /// The next reply, or null when none comes within ReadTimeoutMs.
        /// </summary>
        byte[] Read();
    }
}
