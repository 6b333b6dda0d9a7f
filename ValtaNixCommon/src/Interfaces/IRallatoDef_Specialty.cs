/*
 * Read-only lookup entry of an int ID and a Description, the same shape as IRallatoDef_ApptStatus.
 */
namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoDef_Specialty
    {
        int ID { get;}
        string Description { get;}
    }
}
