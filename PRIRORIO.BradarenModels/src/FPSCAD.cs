/*
 * Turns the payment section of an ordinary supplier invoice into FPSCAD rows, one per
 * DettaglioPagamento. ToEntities reads the customer's VAT number and tax code once. It then walks
 * each DatiPagamento block and its DettaglioPagamento children, so every instalment carries the
 * CondizioniPagamento of its own block. New_FPSCAD supplies each row's keys and space-filled spare
 * columns before ToEntities fills the payment fields. Simplified FSM10 invoices yield an empty
 * list.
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
    /// <summary>
    /// Payment instalments of a supplier invoice: one row per DettaglioPagamento, repeated under
    /// each DatiPagamento block.
    /// </summary>
    public class FPSCAD
    {
        public string IDSCAD { get; set; }
        public string IDHEADSCAD { get; set; }
        public string CONDIZIONIPAGSCAD { get; set; }
        public string MODALITAPAGSCAD { get; set; }
        /// <summary>
        /// Dates are held as integer day numbers produced by ToJulianDate from the XML date text.
        /// </summary>
        public int DATARIFTERMINISCAD { get; set; }
        public decimal GIORNITERMINISCAD { get; set; }
        public int DATASCADENZAPAGSCAD { get; set; }
        public decimal IMPORTOPAGSCAD { get; set; }
        public string IBANSCAD { get; set; }
        public decimal ABISCAD { get; set; }
        public decimal CABSCAD { get; set; }
        public string BICSCAD { get; set; }
        public string DIECI1SCAD { get; set; }
        public string DIECI2SCAD { get; set; }
        public string DIECI3SCAD { get; set; }
        public string DIECI4SCAD { get; set; }
        public string DIECI5SCAD { get; set; }
        public string VENTI1SCAD { get; set; }
        public string VENTI2SCAD { get; set; }
        public string VENTI3SCAD { get; set; }
        public string VENTI4SCAD { get; set; }
        public string VENTI5SCAD { get; set; }
        public string FILLER1SCAD { get; set; }
        public string FILLER2SCAD { get; set; }
        public string FILLER3SCAD { get; set; }
        public string FILLER4SCAD { get; set; }
        public string FILLER5SCAD { get; set; }
        public string STRINGASCAD { get; set; }
        public decimal NUMERO1SCAD { get; set; }
        public decimal NUMERO2SCAD { get; set; }
        public decimal NUMERO3SCAD { get; set; }
        public decimal NUMERO4SCAD { get; set; }
        public decimal NUMERO5SCAD { get; set; }

        /// <summary>
        /// Table name passed to GetMaxLength so IBAN and BIC are cut to the column lengths in the
        /// model.
        /// </summary>
        private const string cstTableName = "FPSCAD";

        public static List<FPSCAD> ToEntities(OracleBradarenEntities Db, DocumentoPassivo FatturaPassiva)
        {
            List<FPSCAD> FPSCADs = new List<FPSCAD>();
            XmlDocument xmlDoc = FatturaPassiva.GetXmlDocument();

            // NON SONO PREVISTE FATTURE SEMPLIFICATE CON PAGAMENTI.
            if (FatturaPassiva.GetFormatoTrasmissioneSdi(xmlDoc) == enmFormatoTrasmissioneSdi.FSM10)
            {
                // An empty list rather than null, so callers can iterate the result in every case.
                return FPSCADs;
            }

            XmlNode root = xmlDoc.DocumentElement;

            // Read once before the loops because every instalment of the invoice shares the same
            // customer; either value is null when its element is absent.
            string partitaIva = root.SelectSingleNode("FatturaElettronicaHeader/CessionarioCommittente/DatiAnagrafici/IdFiscaleIVA/IdCodice")?.InnerText.Trim();
            string codiceFiscale = root.SelectSingleNode("FatturaElettronicaHeader/CessionarioCommittente/DatiAnagrafici/CodiceFiscale")?.InnerText.Trim();

            XmlNodeList nodeList1 = root.SelectNodes("FatturaElettronicaBody/DatiPagamento");
            // An invoice with no DatiPagamento produces no rows.
            foreach (XmlNode node1 in nodeList1)
            {
                // CondizioniPagamento, ModalitaPagamento and ImportoPagamento are read without a
                // null check; if they are missing the whole invoice fails.
                string CondizioniPagamento = node1.SelectSingleNode("CondizioniPagamento").InnerText;

                XmlNodeList nodeList2 = node1.SelectNodes("DettaglioPagamento");
                foreach (XmlNode node2 in nodeList2)
                {
                    // Each instalment gets its own new Guid but the same header key, so several
                    // rows can hang off one invoice.
                    FPSCAD entity = New_FPSCAD(FatturaPassiva);
                    // These two codes are stored without the column-length trimming used for IBAN
                    // and BIC.
                    entity.CONDIZIONIPAGSCAD = CondizioniPagamento;
                    entity.MODALITAPAGSCAD = node2.SelectSingleNode("ModalitaPagamento").InnerText;
                    // Missing or malformed dates become day number 0, not null.
                    entity.DATARIFTERMINISCAD = ToJulianDate(node2.SelectSingleNode("DataRiferimentoTerminiPagamento")?.InnerText);
                    // A missing GiorniTerminiPagamento is stored as 0, since Convert.ToDecimal
                    // maps a null string to 0.
                    entity.GIORNITERMINISCAD = Convert.ToDecimal(node2.SelectSingleNode("GiorniTerminiPagamento")?.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                    entity.DATASCADENZAPAGSCAD = ToJulianDate(node2.SelectSingleNode("DataScadenzaPagamento")?.InnerText);
                    entity.IMPORTOPAGSCAD = Convert.ToDecimal(node2.SelectSingleNode("ImportoPagamento").InnerText, System.Globalization.CultureInfo.InvariantCulture);
                    // GetMaxLength reads the column length from the conceptual model.
                    entity.IBANSCAD = ToValidString(node2.SelectSingleNode("IBAN")?.InnerText, Db.GetMaxLength(cstTableName, () => entity.IBANSCAD));
                    // ABI and CAB become decimals, so leading zeros are lost: "03069" is stored as
                    // 3069, and a missing code as 0.
                    entity.ABISCAD = Convert.ToDecimal(node2.SelectSingleNode("ABI")?.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                    entity.CABSCAD = Convert.ToDecimal(node2.SelectSingleNode("CAB")?.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                    entity.BICSCAD = ToValidString(node2.SelectSingleNode("BIC")?.InnerText, Db.GetMaxLength(cstTableName, () => entity.BICSCAD));

                    // The same TipoDocumento is read again for every instalment; if the element is
                    // missing, the NullReferenceException stops the whole invoice.
                    string TipoDocumento = root.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/TipoDocumento").InnerText;
                    // On TD04 credit notes the instalment amount is made positive, except for the
                    // customers listed in Costanti.
                    if (TipoDocumento == "TD04")
                    {
                        if (!Costanti.PartiteIVaImportiNegativi.Contains(partitaIva) && !Costanti.CodiciFiscaliImportiNegativi.Contains(codiceFiscale))
                        {
                            // Only the amount is flipped: for example -150.00 becomes 150.00,
                            // while dates and bank codes are untouched.
                            entity.IMPORTOPAGSCAD = Math.Abs(entity.IMPORTOPAGSCAD);
                        }
                    }

                    // Unlike VAT rows, instalments with a zero amount are kept.
                    FPSCADs.Add(entity);
                }
            }

            return FPSCADs;
        }

        /// <summary>
        /// Sets only the keys and the spare text columns. The payment fields are filled by
        /// ToEntities, and NUMERO1SCAD to NUMERO5SCAD keep 0.
        /// </summary>
        private static FPSCAD New_FPSCAD(DocumentoPassivo FatturaPassiva)
        {
            FPSCAD entity = new FPSCAD();
            // Documento_id ties every instalment to its invoice header.
            entity.IDHEADSCAD = FatturaPassiva.Documento_id.ToString();
            entity.IDSCAD = Guid.NewGuid().ToString();
            entity.DIECI1SCAD = " ";
            entity.DIECI2SCAD = " ";
            entity.DIECI3SCAD = " ";
            entity.DIECI4SCAD = " ";
            entity.DIECI5SCAD = " ";
            entity.VENTI1SCAD = " ";
            entity.VENTI2SCAD = " ";
            entity.VENTI3SCAD = " ";
            entity.VENTI4SCAD = " ";
            entity.VENTI5SCAD = " ";
            entity.FILLER1SCAD = " ";
            entity.FILLER2SCAD = " ";
            entity.FILLER3SCAD = " ";
            entity.FILLER4SCAD = " ";
            entity.FILLER5SCAD = " ";
            entity.STRINGASCAD = " ";
            return entity;
        }
    }
}
