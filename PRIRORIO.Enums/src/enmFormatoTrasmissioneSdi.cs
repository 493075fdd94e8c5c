using System.ComponentModel.DataAnnotations;

namespace PRIRORIO.Enums
{
    /// <summary>
    /// Member names are the transmission format codes themselves, so they must stay spelled
    /// exactly.
    /// </summary>
    public enum enmFormatoTrasmissioneSdi
    {
        /// <summary>
        /// Fatture verso privati (normale)
        /// </summary>
        FPR12 = 0,

        /// <summary>
        /// Fatture verso la P.A. (firmata .p7m)
        /// </summary>
        FPA12 = 1,

        /// <summary>
        /// Fatture semplificato
        /// </summary>
        FSM10 = 2

    }
}
