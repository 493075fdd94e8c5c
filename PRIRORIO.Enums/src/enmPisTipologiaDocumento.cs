/*
 * Three document kinds: Sconosciuto is 0 and the default, FatturaPassiva implicitly 2.
 */
using System.ComponentModel.DataAnnotations;

namespace PRIRORIO.Enums
{
    public enum enmPisTipologiaDocumento
    {
        Sconosciuto = 0,
        FatturaAttiva = 1,
        FatturaPassiva
    }
}
