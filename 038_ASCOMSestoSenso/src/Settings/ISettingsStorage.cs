/*
 * Loads and saves DriverSettings as one whole object.
 */
namespace ASCOM.SestoSenso.Settings
{
    internal interface ISettingsStorage
    {
        DriverSettings ReadSettings();

        void WriteSettings(DriverSettings driverSettings);
    }
}
