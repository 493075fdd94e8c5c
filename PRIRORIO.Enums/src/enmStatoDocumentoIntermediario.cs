using System.ComponentModel.DataAnnotations;

namespace PRIRORIO.Enums
{
    /// <summary>
    /// Names are short lowercase codes and must stay spelled exactly; values 0 to 10 are explicit
    /// and contiguous.
    /// </summary>
    public enum enmStatoDocumentoIntermediario
    {
        rice = 0, // Ricevuto
        datra = 1, // Da trasmettere
        trasm = 2, // Trasmesso alla SDI
        consd = 3, // Consegnato fattura destinatario
        mcons = 4, // Mancata consegna fattura al destinatario. ISTAT
        scart = 5, // Scartato
        appro = 6, // Approvato esito od Esito generico al netto dei decorrenza termini
        rifiu = 7, // Rifiutato
        dcter = 8, // Decorrenza termini esito or EC
        mcrec = 9, // Mancato recapito fattura al destinatario. MiT
        /// <summary>
        /// Last value is 10; new codes should take 11 onward.
        /// </summary>
        noinv = 10 // Non invio fattura
    }
}
