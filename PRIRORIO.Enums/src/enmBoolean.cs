/*
 * Two named states, False implicitly 0 and True 1, so False is the default.
 */
using System.ComponentModel.DataAnnotations;

namespace PRIRORIO.Enums
{
    public enum enmBoolean
    {
        False,

        True
    }
}
