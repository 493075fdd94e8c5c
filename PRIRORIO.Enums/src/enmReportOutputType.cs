/*
 * Two report output kinds; Pdf is 0, so it is the default.
 */
using System.ComponentModel.DataAnnotations;

namespace PRIRORIO.Enums
{
    public enum enmReportOutputType
    {
        Pdf = 0,
        Telerik = 1
    }
}
