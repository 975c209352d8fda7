namespace ASCOM.ElbeRa
{
}
