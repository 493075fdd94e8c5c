/*
 * Lists document type codes; each value equals the number in its name, so TD01 is 1 and TD27 is
 * 27.
 */
namespace PRIRORIO.Enums
{
    public enum enmTipoDocumentoSdi
    {
        TD01 = 1,
        TD02 = 2,
        TD03 = 3,
        TD04 = 4,
        TD05 = 5,
        TD06 = 6,
        TD07 = 7,
        TD08 = 8,
        TD09 = 9,
        /// <summary>
        /// The numbers 10, 11 and 13–15 are skipped, so casting them yields no named member.
        /// </summary>
        TD12 = 12,
        TD16 = 16,
        TD17 = 17,
        TD18 = 18,
        TD19 = 19,
        TD20 = 20,
        TD21 = 21,
        TD22 = 22,
        TD23 = 23,
        TD24 = 24,
        TD25 = 25,
        TD26 = 26,
        TD27 = 27
    }
}
