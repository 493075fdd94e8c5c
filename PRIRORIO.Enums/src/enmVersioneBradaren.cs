/*
 * Chooses between two versions; Vecchio is 0, the default, and Nuovo is 1.
 */
namespace PRIRORIO.Enums
{
    public enum enmVersioneBradaren
    {
        Vecchio,
        Nuovo
    }
}
