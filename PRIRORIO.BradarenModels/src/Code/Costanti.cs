/*
 * Lists of buyer identifiers: FPIIVA compares the invoice's buyer VAT ID and fiscal code to them,
 * and a TD08 or TD04 invoice whose buyer matches either list keeps its negative amounts.
 */
using System.Collections.Generic;

namespace PRIRORIO.BradarenModels.Code
{
    public static class Costanti
    {
        public static readonly List<string> PartiteIVaImportiNegativi = new List<string>()
        {
            "00225500131",
            "00635620131",
            "00192600138"
        };

        public static readonly List<string> CodiciFiscaliImportiNegativi = new List<string>()
        {
            "00225500131",
            "80004220135",
            "00192600138"
        };
    }
}
