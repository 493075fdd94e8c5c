/*
 * Lists the states of a passive document; the values 0, 1, 3 and 7 each add one more low bit.
 */
namespace PRIRORIO.Enums
{
    public enum enmStatoDocumentoPassivoBradaren
    {
        PRIRORIO_DaAggiornare = 0,
        BRADAREN_Controllare = 1,
        BRADAREN_Contabilizzare = 3,
        BRADAREN_Contabilizzata = 7
    }
}
