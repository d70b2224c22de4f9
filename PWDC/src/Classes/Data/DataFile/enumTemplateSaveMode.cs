/*
 * What a saved favorite stores: the communication alone, or with the device too.
 */
namespace PWDC.Classes.Data.DataFile
{
    public enum enumTemplateSaveMode
    {
        Communication,
        CommunicationAndDevice,
    }
}
