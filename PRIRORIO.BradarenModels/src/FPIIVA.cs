/*
 * Turns the VAT summary of an incoming electronic invoice into FPIIVA rows. ToEntities reads the
 * transmission format and sends FSM10 documents to the simplified reader and all others to the
 * ordinary one. Both readers start each row from New_FPIIVA and fill it from the XML. They cut
 * text to the model's column length through Db.GetMaxLength and ToValidString. For credit-type
 * documents they turn amounts positive unless the buyer appears in Costanti. They drop rows whose
 * taxable amount and tax are both zero, and they return the list without saving it.
 */
using PRIRORIO.Enums;
using PRIRORIO.BradarenModels.Code;
using PRIRORIO.Shared;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using static PRIRORIO.BradarenModels.Code.Funzioni;

namespace PRIRORIO.BradarenModels
{
    public class FPIIVA
    {
        /// <summary>
        /// IDIIVA is a fresh GUID per row; IDHEADIIVA holds the source document's id and ties every
        /// row of one invoice together.
        /// </summary>
        public string IDIIVA { get; set; }
        public string IDHEADIIVA { get; set; }
        public decimal ALIQUOTAIIVA { get; set; }
        public string NATURAIIVA { get; set; }
        public decimal SPACCESSORIEIIVA { get; set; }
        public decimal ARROTOINDIIVA { get; set; }
        public decimal IMPONIBILEIIVA { get; set; }
        public decimal IMPOSTAIIVA { get; set; }
        public string ESIGIBILITAIIVA { get; set; }
        /// <summary>
        /// Holds the Natura code cut to 5 characters, whatever length the model gives NATURAIIVA.
        /// </summary>
        public string VENTIIIVA { get; set; }
        /// <summary>
        /// The free and filler text fields are only ever set to a single space, and the NUMERO
        /// fields are left at 0.
        /// </summary>
        public string LIBERO1IIVA { get; set; }
        public string LIBERO2IIVA { get; set; }
        public string FILLER1IIVA { get; set; }
        public string FILLER2IIVA { get; set; }
        public string STRINGAIIVA { get; set; }
        public decimal NUMERO1IIVA { get; set; }
        public decimal NUMERO2IIVA { get; set; }
        public decimal NUMERO3IIVA { get; set; }
        public decimal NUMERO4IIVA { get; set; }
        public decimal NUMERO5IIVA { get; set; }

        /// <summary>
        /// Entity name given to GetMaxLength; it must match the model's entity type name, or every
        /// lookup returns null and no text is truncated.
        /// </summary>
        private const string cstTableName = "FPIIVA";

        /// <summary>
        /// Azzero è gestito come Natura.
        /// </summary>
        private class IVASemplificata
        {
            /// <summary>
            /// Natura and Aliquota together form the grouping key, so lines with the same rate but
            /// different Natura stay in separate rows.
            /// </summary>
            public string Natura { get; set; }

            public decimal? Aliquota { get; set; }

            public decimal? Importo { get; set; }

            public decimal? Imposta { get; set; }
        }

        /// <summary>
        /// FSM10 invoices carry their VAT per goods line, the others in DatiRiepilogo blocks, so
        /// each format has its own reader.
        /// </summary>
        public static List<FPIIVA> ToEntities(OracleBradarenEntities Db, DocumentoPassivo FatturaPassiva)
        {
            XmlDocument xmlDoc = FatturaPassiva.GetXmlDocument();

            if (FatturaPassiva.GetFormatoTrasmissioneSdi(xmlDoc) == enmFormatoTrasmissioneSdi.FSM10)
            {
                return ToEntities_Semplificata(Db, FatturaPassiva, xmlDoc);
            }
            else
            {
                return ToEntities_Ordinaria(Db, FatturaPassiva, xmlDoc);
            }
        }

        /// <summary>
        /// PER FATTURE SEMPLIFICATE (FSM10)
        /// </summary>
        private static List<FPIIVA> ToEntities_Semplificata(OracleBradarenEntities Db, DocumentoPassivo FatturaPassiva, XmlDocument xmlDoc)
        {
            List<FPIIVA> FPIIVAs = new List<FPIIVA>();
            XmlNode root = xmlDoc.DocumentElement;

            // Calcolo l'IVA e la scorporo se l'Imposta = 0.
            List<IVASemplificata> IVASemplificate = new List<IVASemplificata>();
            // A simplified invoice states VAT per goods line, so each DatiBeniServizi node gives
            // one entry before grouping.
            XmlNodeList nodeListDatiBeniServizi = root.SelectNodes("FatturaElettronicaBody/DatiBeniServizi");
            foreach (XmlNode node in nodeListDatiBeniServizi)
            {
                // Convert.ToDecimal turns a missing element (null text) into 0, so absent
                // Aliquota, Imposta or Importo count as zero, while non-numeric text throws a
                // FormatException.
                IVASemplificata ivaSemplificata = new IVASemplificata
                {
                    Aliquota = Convert.ToDecimal(node.SelectSingleNode("DatiIVA/Aliquota")?.InnerText, System.Globalization.CultureInfo.InvariantCulture),
                    Imposta = Convert.ToDecimal(node.SelectSingleNode("DatiIVA/Imposta")?.InnerText, System.Globalization.CultureInfo.InvariantCulture),
                    Importo = Convert.ToDecimal(node.SelectSingleNode("Importo")?.InnerText, System.Globalization.CultureInfo.InvariantCulture),
                    Natura = node.SelectSingleNode("Natura")?.InnerText,
                };

                // Se imposta = 0, scorporo l'IVA.
                if (ivaSemplificata.Imposta == null || ivaSemplificata.Imposta == 0)
                {
                    // Importo is treated as VAT-inclusive: with Importo 122 and Aliquota 22,
                    // 122*100/122 = 100, so the extracted tax is 22; with Aliquota 0 the tax stays
                    // 0.
                    decimal centoPercento = 100;

                    decimal? ImportoDivideAliquota = (ivaSemplificata.Importo * centoPercento) / (centoPercento + ivaSemplificata.Aliquota);
                    decimal? ImponibileScorporato = (ivaSemplificata.Importo - ImportoDivideAliquota);

                    ivaSemplificata.Imposta = ImponibileScorporato;
                }

                IVASemplificate.Add(ivaSemplificata);
            }

            // Raggruppo per Natura e IVA.
            List<IVASemplificata> IVASemplificate_Grouped = IVASemplificate.GroupBy(m => new
            {
                m.Natura,
                m.Aliquota
            })
            .Select(g => new IVASemplificata
            {
                Natura = g.Key.Natura,
                Aliquota = g.Key.Aliquota,
                Importo = g.Sum(m => m.Importo.GetValueOrDefault(0)),
                Imposta = g.Sum(m => m.Imposta.GetValueOrDefault(0)),
            })
            .ToList();

            foreach (IVASemplificata ivaSemplificata in IVASemplificate_Grouped)
            {
                FPIIVA entity = New_FPIIVA(FatturaPassiva);
                entity.NATURAIIVA = ToValidString(ivaSemplificata.Natura, Db.GetMaxLength(cstTableName, () => entity.NATURAIIVA));
                entity.ALIQUOTAIIVA = Convert.ToDecimal(ivaSemplificata.Aliquota.Value, System.Globalization.CultureInfo.InvariantCulture);
                // Importo is gross, so the taxable amount is what remains after the tax: 183 - 33
                // = 150 in the grouped example.
                entity.IMPONIBILEIIVA = ivaSemplificata.Importo.Value - ivaSemplificata.Imposta.Value;
                entity.IMPOSTAIIVA = ivaSemplificata.Imposta.Value;
                entity.VENTIIIVA = ToValidString(ivaSemplificata.Natura, 5);

                // These document-level values are the same on every pass; TipoDocumento must be
                // present, since it is read without a null check.
                string TipoDocumento = root.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/TipoDocumento").InnerText;
                // The simplified format has the buyer's IDs under IdentificativiFiscali, where the
                // ordinary reader uses DatiAnagrafici.
                string partitaIva = root.SelectSingleNode("FatturaElettronicaHeader/CessionarioCommittente/IdentificativiFiscali/IdFiscaleIVA/IdCodice")?.InnerText.Trim();
                string codiceFiscale = root.SelectSingleNode("FatturaElettronicaHeader/CessionarioCommittente/IdentificativiFiscali/CodiceFiscale")?.InnerText.Trim();
                if (TipoDocumento == "TD08")
                {
                    // Contains returns false for a missing ID, so a buyer with no IDs has its
                    // amounts made positive.
                    if (!Costanti.PartiteIVaImportiNegativi.Contains(partitaIva) && !Costanti.CodiciFiscaliImportiNegativi.Contains(codiceFiscale))
                    {
                        entity.IMPONIBILEIIVA = Math.Abs(entity.IMPONIBILEIIVA);
                        entity.IMPOSTAIIVA = Math.Abs(entity.IMPOSTAIIVA);
                    }
                }

                // A group whose lines cancel out, or whose amounts are all zero, produces no row.
                if (entity.IMPONIBILEIIVA != 0 || entity.IMPOSTAIIVA != 0)
                {
                    FPIIVAs.Add(entity);
                }
            }

            return FPIIVAs;
        }

        /// <summary>
        /// PER FATTURE ORDINARIE.
        /// </summary>
        private static List<FPIIVA> ToEntities_Ordinaria(OracleBradarenEntities Db, DocumentoPassivo FatturaPassiva, XmlDocument xmlDoc)
        {
            List<FPIIVA> FPIIVAs = new List<FPIIVA>();
            XmlNode root = xmlDoc.DocumentElement;

            // Each DatiRiepilogo block already holds a rate total, so it maps to one row with no
            // grouping and no extraction of VAT from gross amounts.
            XmlNodeList nodeList = root.SelectNodes("FatturaElettronicaBody/DatiBeniServizi/DatiRiepilogo");
            foreach (XmlNode node in nodeList)
            {
                FPIIVA entity = New_FPIIVA(FatturaPassiva);
                // AliquotaIVA, ImponibileImporto and Imposta are required and read without a null
                // check; the optional elements fall back to 0 or a single space.
                entity.ALIQUOTAIIVA = Convert.ToDecimal(node.SelectSingleNode("AliquotaIVA").InnerText, System.Globalization.CultureInfo.InvariantCulture);
                entity.NATURAIIVA = ToValidString(node.SelectSingleNode("Natura")?.InnerText, Db.GetMaxLength(cstTableName, () => entity.NATURAIIVA));
                entity.SPACCESSORIEIIVA = Convert.ToDecimal(node.SelectSingleNode("SpeseAccessorie")?.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                entity.ARROTOINDIIVA = Convert.ToDecimal(node.SelectSingleNode("Arrotondamento")?.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                entity.IMPONIBILEIIVA = Convert.ToDecimal(node.SelectSingleNode("ImponibileImporto").InnerText, System.Globalization.CultureInfo.InvariantCulture);
                entity.IMPOSTAIIVA = Convert.ToDecimal(node.SelectSingleNode("Imposta").InnerText, System.Globalization.CultureInfo.InvariantCulture);
                entity.ESIGIBILITAIIVA = ToValidString(node.SelectSingleNode("EsigibilitaIVA")?.InnerText, Db.GetMaxLength(cstTableName, () => entity.ESIGIBILITAIIVA));
                entity.VENTIIIVA = ToValidString(node.SelectSingleNode("Natura")?.InnerText, 5);

                string TipoDocumento = root.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/TipoDocumento").InnerText;
                string partitaIva = root.SelectSingleNode("FatturaElettronicaHeader/CessionarioCommittente/DatiAnagrafici/IdFiscaleIVA/IdCodice")?.InnerText.Trim();
                string codiceFiscale = root.SelectSingleNode("FatturaElettronicaHeader/CessionarioCommittente/DatiAnagrafici/CodiceFiscale")?.InnerText.Trim();
                // In the ordinary format the sign rule applies to TD04, with the same buyer lists
                // and the same handling of missing IDs as the simplified reader.
                if (TipoDocumento == "TD04")
                {
                    if (!Costanti.PartiteIVaImportiNegativi.Contains(partitaIva) && !Costanti.CodiciFiscaliImportiNegativi.Contains(codiceFiscale))
                    {
                        entity.IMPONIBILEIIVA = Math.Abs(entity.IMPONIBILEIIVA);
                        entity.IMPOSTAIIVA = Math.Abs(entity.IMPOSTAIIVA);
                    }
                }

                // Blocks with zero taxable amount and zero tax are skipped, as in the simplified
                // reader.
                if (entity.IMPONIBILEIIVA != 0 || entity.IMPOSTAIIVA != 0)
                {
                    FPIIVAs.Add(entity);
                }
            }

            return FPIIVAs;
        }

        /// <summary>
        /// Gives every row a new GUID and the document id, sets text fields to a single space and
        /// amounts to 0, so fields the XML does not supply still hold a value.
        /// </summary>
        private static FPIIVA New_FPIIVA(DocumentoPassivo FatturaPassiva)
        {
            FPIIVA entity = new FPIIVA();
            entity.IDHEADIIVA = FatturaPassiva.Documento_id.ToString();
            entity.IDIIVA = Guid.NewGuid().ToString();
            entity.ALIQUOTAIIVA = 0;
            entity.NATURAIIVA = " ";
            entity.SPACCESSORIEIIVA = 0;
            entity.ARROTOINDIIVA = 0;
            entity.IMPONIBILEIIVA = 0;
            entity.IMPOSTAIIVA = 0;
            entity.ESIGIBILITAIIVA = " ";
            entity.VENTIIIVA = " ";
            entity.LIBERO1IIVA = " ";
            entity.LIBERO2IIVA = " ";
            entity.FILLER1IIVA = " ";
            entity.FILLER2IIVA = " ";
            entity.STRINGAIIVA = " ";
            return entity;
        }
    }
}
