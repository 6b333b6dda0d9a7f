/*
 * Read-only lookup entry pairing an int ID with a Description string.
 */
namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoDef_ApptStatus
    {
        int ID { get;}
        string Description { get;}
    }
}
