/*
 * A server port number that can be read and set.
 */
namespace ZenvoLix
{
    public interface IConnectionSettings
    {
        ushort ServerPort { get; set; }
    }
}
