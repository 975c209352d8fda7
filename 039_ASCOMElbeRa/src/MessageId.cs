/*
 * Byte-sized identifiers for the position, guide-rate and slow-goto messages.
 */
namespace ASCOM.ElbeRa
{
    internal enum MessageId : byte
    { 
        MC_GET_POSITION = 0x01, 
        MC_SET_POSITION = 0x04, 

        MC_SET_POS_GUIDERATE = 0x06, 
        MC_SET_NEG_GUIDERATE = 0x07,
        MC_GOTO_SLOW = 0x17, 
    }
}
