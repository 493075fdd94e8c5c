/*
 * Turns the withholding-tax blocks of an incoming invoice's general data into FPRITE rows linked
 * to the document by its id. FSM10 invoices give an empty list. Every other invoice gets one row
 * per DatiRitenuta node, with text cut to the model's column length through GetMaxLength and
 * ToValidString. Amounts keep the sign given in the XML, and no row is filtered out.
 */
using PRIRORIO.Enums;
using PRIRORIO.BradarenModels.Code;
using PRIRORIO.Shared;
using System;
using System.Collections.Generic;
using System.Xml;
using static PRIRORIO.BradarenModels.Code.Funzioni;

namespace PRIRORIO.BradarenModels
{
    public class FPRITE
    {
        public string IDRITE { get; set; }
        public string IDHEADRITE { get; set; }
        public string TIPORITENUTARITE { get; set; }
        public decimal IMPORTORITENUTARITE { get; set; }
        public decimal ALIQRITENUTARITE { get; set; }
        public string CAUPAGRITENUTARITE { get; set; }
        public string FILLERRITE { get; set; }
        public decimal NUMERO1RITE { get; set; }
        public int DATA1RITE { get; set; }

        private const string cstTableName = "FPRITE";

        public static List<FPRITE> ToEntities(OracleBradarenEntities Db, DocumentoPassivo FatturaPassiva)
        {
            List<FPRITE> FPRITEs = new List<FPRITE>();
            XmlDocument xmlDoc = FatturaPassiva.GetXmlDocument();

            // NON SONO PREVISTE FATTURE SEMPLIFICATE CON RITENUTE.
            if (FatturaPassiva.GetFormatoTrasmissioneSdi(xmlDoc) == enmFormatoTrasmissioneSdi.FSM10)
            {
                return FPRITEs;
            }

            XmlNode root = xmlDoc.DocumentElement;

            // No DatiRitenuta node gives an empty list, and each node present gives a row even
            // when its amounts are zero.
            XmlNodeList nodeList = root.SelectNodes("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/DatiRitenuta");
            foreach (XmlNode node in nodeList)
            {
                FPRITE entity = New_FPRITE(FatturaPassiva);
                entity.TIPORITENUTARITE = ToValidString(node.SelectSingleNode("TipoRitenuta")?.InnerText, Db.GetMaxLength(cstTableName, () => entity.TIPORITENUTARITE));
                // A missing ImportoRitenuta or AliquotaRitenuta becomes 0, because
                // Convert.ToDecimal returns 0 for null text.
                entity.IMPORTORITENUTARITE = Convert.ToDecimal(node.SelectSingleNode("ImportoRitenuta")?.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                entity.ALIQRITENUTARITE = Convert.ToDecimal(node.SelectSingleNode("AliquotaRitenuta")?.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                entity.CAUPAGRITENUTARITE = ToValidString(node.SelectSingleNode("CausalePagamento")?.InnerText, Db.GetMaxLength(cstTableName, () => entity.CAUPAGRITENUTARITE));

                FPRITEs.Add(entity);
            }

            return FPRITEs;
        }

        /// <summary>
        /// Only the ids and the filler are set; NUMERO1RITE and DATA1RITE keep their default 0, and
        /// a DATA1RITE of 0 stands for the base date in the Funzioni day-count format.
        /// </summary>
        private static FPRITE New_FPRITE(DocumentoPassivo FatturaPassiva)
        {
            FPRITE entity = new FPRITE();
            entity.IDHEADRITE = FatturaPassiva.Documento_id.ToString();
            entity.IDRITE = Guid.NewGuid().ToString();
            entity.FILLERRITE = " ";
            return entity;
        }
    }
}
