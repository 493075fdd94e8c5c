/*
 * Lists event kinds numbered 0 to 3, with Debug last at 3, after Errore.
 */
namespace PRIRORIO.Enums
{
    public enum enmTipoEvento
    {
        Informazione = 0,
        Avviso = 1,
        Errore = 2,
        Debug = 3
    }
}
