/*
 * Two states: DaArchiviare is 0 and so the default, Archiviato implicitly 1.
 */
using System.ComponentModel.DataAnnotations;
namespace PRIRORIO.Enums
{
    public enum enmStatoArchiviazioneDocumento
    {
        DaArchiviare = 0,
        Archiviato
    }
}
