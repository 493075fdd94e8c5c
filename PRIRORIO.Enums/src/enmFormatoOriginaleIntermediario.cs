using System.ComponentModel.DataAnnotations;

namespace PRIRORIO.Enums
{
    /// <summary>
    /// Lowercase names match file extensions; renaming changes any text produced from them.
    /// </summary>
    public enum enmFormatoOriginaleIntermediario
    {
        /// <summary>
        /// Pkcs#7 (firma)
        /// </summary>
        p7m = 0,

        /// <summary>
        /// XML semplice
        /// </summary>
        xml = 1

    }
}
