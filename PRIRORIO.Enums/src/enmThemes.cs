/*
 * Lists two theme choices; with no explicit values, Material is 0 and Metro is 1.
 */
namespace PRIRORIO.Enums
{
    public enum enmThemes
    {
        Material,
        Metro
    }
}
