/*
 * Adds up invoice amounts from the body element of an electronic invoice, with one set of methods
 * for the ordinary layout and one for the simplified layout. The ordinary layout reads its taxable
 * amount and its tax from each DatiBeniServizi/DatiRiepilogo summary, and its total is their sum.
 * The simplified layout reads its total from Importo and its tax from DatiIVA/Imposta in each
 * DatiBeniServizi block, and its taxable amount is the difference. The XmlDocument overloads pass
 * the first FatturaElettronicaBody child of the root to the node overloads.
 */
using System;
using System.Globalization;
using System.Xml;

namespace PRIRORIO.Shared.Code
{
    public static class Utility
    {
        public static decimal CalcolaTotaleDocumento_Ordinaria(System.Xml.XmlDocument XmlDocument)
        {
            // If the root has no FatturaElettronicaBody child, null is passed on and the node
            // overload throws a NullReferenceException.
            return CalcolaTotaleDocumento_Ordinaria(XmlDocument.DocumentElement.SelectSingleNode("FatturaElettronicaBody"));
        }

        public static decimal CalcolaTotaleDocumento_Ordinaria(System.Xml.XmlNode NodoFatturaElettronicaBody)
        {
            return CalcolaImponibileDocumento_Ordinaria(NodoFatturaElettronicaBody) + CalcolaImpostaDocumento_Ordinaria(NodoFatturaElettronicaBody);
        }

        public static decimal CalcolaImponibileDocumento_Ordinaria(System.Xml.XmlNode NodoFatturaElettronicaBody)
        {
            decimal sum = new decimal();
            // These unprefixed XPath steps match only elements in no namespace; with no matches
            // the loop is skipped and the sum is 0.
            XmlNodeList nodeListDatiRiepilogo = NodoFatturaElettronicaBody.SelectNodes("DatiBeniServizi/DatiRiepilogo");
            foreach (XmlNode nodeDatiRiepilogo in nodeListDatiRiepilogo)
            {
                // A missing ImponibileImporto gives a null string, which Convert.ToDecimal turns
                // into 0; the invariant culture reads "100.50" as 100.50, and text that is not a
                // number throws a FormatException.
                sum += Convert.ToDecimal(nodeDatiRiepilogo.SelectSingleNode("ImponibileImporto")?.InnerText, CultureInfo.InvariantCulture);
            }
            return sum;
        }

        public static decimal CalcolaImpostaDocumento_Ordinaria(System.Xml.XmlNode NodoFatturaElettronicaBody)
        {
            decimal sum = new decimal();
            XmlNodeList nodeListDatiRiepilogo = NodoFatturaElettronicaBody.SelectNodes("DatiBeniServizi/DatiRiepilogo");
            foreach (XmlNode nodeDatiRiepilogo in nodeListDatiRiepilogo)
            {
                sum += Convert.ToDecimal(nodeDatiRiepilogo.SelectSingleNode("Imposta")?.InnerText, CultureInfo.InvariantCulture);
            }
            return sum;
        }

        public static decimal CalcolaTotaleDocumento_Semplificata(System.Xml.XmlDocument XmlDocument)
        {
            return CalcolaTotaleDocumento_Semplificata(XmlDocument.DocumentElement.SelectSingleNode("FatturaElettronicaBody"));
        }

        public static decimal CalcolaTotaleDocumento_Semplificata(System.Xml.XmlNode NodoFatturaElettronicaBody)
        {
            decimal sum = new decimal();
            XmlNodeList nodeListDatiBeniServizi = NodoFatturaElettronicaBody.SelectNodes("DatiBeniServizi");
            foreach (XmlNode nodeDatiBeniServizi in nodeListDatiBeniServizi)
            {
                sum += Convert.ToDecimal(nodeDatiBeniServizi.SelectSingleNode("Importo")?.InnerText, CultureInfo.InvariantCulture);
            }
            return sum;
        }

        public static decimal CalcolaImponibileDocumento_Semplificata(System.Xml.XmlNode NodoFatturaElettronicaBody)
        {
            // Derived by subtraction, e.g. Importo 122.00 and Imposta 22.00 give a taxable amount
            // of 100.00.
            return CalcolaTotaleDocumento_Semplificata(NodoFatturaElettronicaBody) - CalcolaImpostaDocumento_Semplificata(NodoFatturaElettronicaBody);
        }

        public static decimal CalcolaImpostaDocumento_Semplificata(System.Xml.XmlNode NodoFatturaElettronicaBody)
        {
            decimal sum = new decimal();
            XmlNodeList nodeListDatiBeniServizi = NodoFatturaElettronicaBody.SelectNodes("DatiBeniServizi");
            foreach (XmlNode nodeDatiBeniServizi in nodeListDatiBeniServizi)
            {
                sum += Convert.ToDecimal(nodeDatiBeniServizi.SelectSingleNode("DatiIVA/Imposta")?.InnerText, CultureInfo.InvariantCulture);
            }
            return sum;
        }
    }
}
