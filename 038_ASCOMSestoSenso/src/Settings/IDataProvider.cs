/*
 * Lists the serial port names and speeds available.
 */
namespace ASCOM.SestoSenso.Settings
{
    public interface IDataProvider
    {
        string[] AvailableComPorts { get; }

        int[] AvailableComSpeeds { get; }

    }
}
