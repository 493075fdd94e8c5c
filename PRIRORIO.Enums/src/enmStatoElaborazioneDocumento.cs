/*
 * Lists document processing states; zero, DaElaborare, is the default, and Elaborato jumps to 9.
 */
namespace PRIRORIO.Enums
{
    public enum enmStatoElaborazioneDocumento
    {
        DaElaborare = 0,
        Trasmesso = 1,
        Elaborato = 9
    }
}
