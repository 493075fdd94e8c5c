/*
 * Builds one FPHEAD header row from an incoming invoice (DocumentoPassivo) by reading its XML with
 * XPath and copying each value onto a flat set of properties. ToEntity loads the XmlDocument once
 * and asks the invoice for its transmission format. FSM10 documents go to ToEntity_Semplificata
 * and all others to ToEntity_Ordinaria. Both start from New_FPHEAD, which fills identity, link,
 * state and blank defaults, and then overwrite whatever the XML provides. String values go through
 * Funzioni.ToValidString with a length from Db.GetMaxLength for the same property, so Db must be
 * usable before any mapping call. UpdateEntity refreshes only the portal id and the split PDF link
 * on an existing row.
 */
using PRIRORIO.Shared.Code;
using System;
using System.Globalization;
using System.Linq;

using PRIRORIO.Enums;
using PRIRORIO.Shared.Classi;
using PRIRORIO.Shared;

using PRIRORIO.BradarenModels.Code;
using System.Xml;

namespace PRIRORIO.BradarenModels
{
    /// <summary>
    /// Flat header row with one property per column. Strings left unused by a mapping default to a
    /// single space rather than null, and decimals default to 0. Only the static factory ToEntity
    /// builds populated instances; the constructor is the implicit one and sets nothing.
    /// </summary>
    public class FPHEAD
    {
        /// <summary>
        /// Table name passed to Db.GetMaxLength together with a property selector, so every length
        /// lookup is tied to this table.
        /// </summary>
        private const string cstTableName = "FPHEAD";

        /// <summary>
        /// Set from Documento_id in New_FPHEAD. It is not changed by UpdateEntity, unlike
        /// IDPORTALEHEAD.
        /// </summary>
        public string IDHEAD { get; set; }
        public string PAESECEDENTEHEAD { get; set; }
        public string CODICECEDENTEHEAD { get; set; }
        public string CODFISCCEDENTEHEAD { get; set; }
        public string DENOMINAZIONEHEAD { get; set; }
        public string NOMEHEAD { get; set; }
        public string COGNOMEHEAD { get; set; }
        public string PAESERAPPRHEAD { get; set; }
        public string CODICERAPPRHEAD { get; set; }
        public string CODFISCRAPPRHEAD { get; set; }
        public string DENOMRAPPRHEAD { get; set; }
        public string NOMERAPPRHEAD { get; set; }
        public string COGNOMERAPPRHEAD { get; set; }
        public string PAESECESSHEAD { get; set; }
        public string CODICECESSHEAD { get; set; }
        public string CODFISCCESSHEAD { get; set; }
        public string TIPODOCHEAD { get; set; }
        public string MONETAHEAD { get; set; }
        /// <summary>
        /// Holds the document date as the int returned by Funzioni.ToJulianDate, not as a DateTime.
        /// It stays 0 only if no mapping runs.
        /// </summary>
        public int DATAHEAD { get; set; }
        public string NUMEROHEAD { get; set; }
        public string TIPORITENUTAHEAD { get; set; }
        /// <summary>
        /// Withholding amount. It is set to 0 when the invoice has two or more DatiRitenuta blocks.
        /// </summary>
        public decimal IMPORTORITENUTAHEAD { get; set; }
        public decimal ALIQRITENUTAHEAD { get; set; }
        public string CAUPAGRITENUTAHEAD { get; set; }
        public string BOLLOHEAD { get; set; }
        public decimal IMPORTOBOLLOHEAD { get; set; }
        public string TIPOCASSAHEAD { get; set; }
        public decimal ALCASSAHEAD { get; set; }
        public decimal IMPOCONTRCASSAHEAD { get; set; }
        public decimal IMPOCASSAHEAD { get; set; }
        public decimal ALIQIVAHEAD { get; set; }
        public string RITENUTAHEAD { get; set; }
        public string NATURARITENUTAHEAD { get; set; }
        public string RIFAMMRITENUTAHEAD { get; set; }
        /// <summary>
        /// Document total. It comes either from ImportoTotaleDocumento or from a computed total,
        /// and is possibly made positive for the types TD04 and TD08 (see the mapping methods).
        /// </summary>
        public decimal IMPORTODOCHEAD { get; set; }
        public decimal ARROTONDAMENTOHEAD { get; set; }
        public string CAUSALEHEAD { get; set; }

        /// <summary>
        /// Backing int for enmStatoBradaren. New_FPHEAD starts it at PRIRORIO_DaAggiornare.
        /// </summary>
        public int STATOHEAD { get; set; }

        /// <summary>
        /// Scheme plus "://" plus the authority of PublicPdfLink. PATHANDQUERYHEAD holds the
        /// remainder, so joining the two rebuilds the link.
        /// </summary>
        public string HOSTHEAD { get; set; }
        public string PATHANDQUERYHEAD { get; set; }
        public string APPROVAZIONEHEAD { get; set; }
        public string ESERCIZIOREGHEAD { get; set; }
        public string REPARTOCGHEAD { get; set; }
        public string NUMEROREGCGHEAD { get; set; }
        /// <summary>
        /// Int form of enmStatoAggiornamentoDocumento, set to DaAggiornare on creation.
        /// </summary>
        public int AGGIORNAMENTOHEAD { get; set; }

        public string INDIRIZZOHEAD { get; set; }
        public string CAPHEAD { get; set; }
        public string COMUNEHEAD { get; set; }
        public string PROVINCIAHEAD { get; set; }
        public string NAZIONEHEAD { get; set; }
        public string TELEFONOHEAD { get; set; }
        public string FAXHEAD { get; set; }
        public string EMAILHEAD { get; set; }
        /// <summary>
        /// "Y" when the source invoice is flagged enmInErrore True, otherwise a single space.
        /// </summary>
        public string CHECK1HEAD { get; set; }
        public string CHECK2HEAD { get; set; }

        public string CODICI1HEAD { get; set; }
        public string CODICI2HEAD { get; set; }
        public string CODICI3HEAD { get; set; }
        public string CODICI4HEAD { get; set; }
        public string DIECI1HEAD { get; set; }
        public string DIECI2HEAD { get; set; }
        public string DIECI3HEAD { get; set; }
        public string DIECI4HEAD { get; set; }
        public string DIECI5HEAD { get; set; }
        /// <summary>
        /// Carries the SDI identifier of the invoice, not a free value, in both mapping paths.
        /// </summary>
        public string VENTI1HEAD { get; set; }
        public string VENTI2HEAD { get; set; }
        public string VENTI3HEAD { get; set; }
        public string VENTI4HEAD { get; set; }
        public string VENTI5HEAD { get; set; }
        /// <summary>
        /// Fixed-layout concatenation of the seller's tax regime and REA data, built at the end of
        /// each mapping method.
        /// </summary>
        public string LIBERO1HEAD { get; set; }
        public string LIBERO2HEAD { get; set; }
        public string LIBERO3HEAD { get; set; }

        public string FILLER1HEAD { get; set; }
        public string FILLER2HEAD { get; set; }
        public string FILLER3HEAD { get; set; }
        public string STRINGAHEAD { get; set; }
        /// <summary>
        /// Reception date at the intermediary, converted with Funzioni.ToJulianDate and stored as a
        /// decimal.
        /// </summary>
        public decimal NUMERO1HEAD { get; set; }
        public decimal NUMERO2HEAD { get; set; }
        public decimal NUMERO3HEAD { get; set; }
        public decimal NUMERO4HEAD { get; set; }
        public decimal NUMERO5HEAD { get; set; }
        public decimal NUMERO6HEAD { get; set; }
        public decimal NUMERO7HEAD { get; set; }
        public decimal NUMERO8HEAD { get; set; }
        public decimal NUMERO9HEAD { get; set; }
        public decimal NUMERO10HEAD { get; set; }

        public string NOMEFILEHEAD { get; set; }
        /// <summary>
        /// Copied from Documento_key on creation.
        /// </summary>
        public string KEYHEAD { get; set; }
        /// <summary>
        /// Set from Documento_id on creation and again by UpdateEntity, so it matches IDHEAD unless
        /// changed elsewhere.
        /// </summary>
        public string IDPORTALEHEAD { get; set; }

        // visualizzazione della Enum
        public enmStatoDocumentoPassivoBradaren enmStatoBradaren
        {
            // A plain cast both ways. An int with no matching enum member still converts without
            // error and shows as its number.
            get { return (enmStatoDocumentoPassivoBradaren)STATOHEAD; }
            set { STATOHEAD = (int)value; }
        }

        /// <summary>
        /// Entry point for new rows. The XmlDocument is built once here and handed on, so both
        /// mapping paths read the same parsed tree. Any exception from parsing, format detection or
        /// mapping propagates to the caller, and no partial entity is returned.
        /// </summary>
        public static FPHEAD ToEntity(OracleBradarenEntities Db, DocumentoPassivo FatturaPassiva)
        {
            // Devo fare il casting dell'xml a causa dell'incompatibilità dello schema xml (http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2/Schema_del_file_xml_FatturaPA_v1.2.xsd) con quello reale.
            XmlDocument xmlDoc = FatturaPassiva.GetXmlDocument();

            // Only the FSM10 format takes the simplified path. Every other value, including
            // unrecognised formats, is mapped with the ordinary layout.
            if (FatturaPassiva.GetFormatoTrasmissioneSdi(xmlDoc) == enmFormatoTrasmissioneSdi.FSM10)
            {
                // Fattura di tipo semplificata
                return ToEntity_Semplificata(Db, FatturaPassiva, xmlDoc);
            }
            else
            {
                // Fattura di tipo ordinaria
                return ToEntity_Ordinaria(Db, FatturaPassiva, xmlDoc);
            }
        }

        /// <summary>
        /// Used on a row that already exists. It rewrites only IDPORTALEHEAD, HOSTHEAD and
        /// PATHANDQUERYHEAD and leaves every mapped invoice value as it is.
        /// </summary>
        public void UpdateEntity(OracleBradarenEntities Db, DocumentoPassivo FatturaPassiva)
        {
            this.IDPORTALEHEAD = FatturaPassiva.Documento_id.ToString();
            // new Uri throws on a null, relative or malformed PublicPdfLink, and in that case none
            // of the link fields are changed.
            Uri myUri = new Uri(FatturaPassiva.PublicPdfLink);
            // Authority includes the port only when it is not the scheme's default. A link on a
            // non-default port therefore keeps it here, and a default-port link yields just scheme
            // and host.
            this.HOSTHEAD = myUri.Scheme + "://" + myUri.Authority;
            this.PATHANDQUERYHEAD = myUri.PathAndQuery;
        }

        /// <summary>
        /// Maps the simplified layout, where seller identity sits directly under CedentePrestatore
        /// and buyer identity under IdentificativiFiscali. Withholding, stamp duty, pension fund,
        /// contacts and causale are not read here, so they keep New_FPHEAD's defaults.
        /// </summary>
        private static FPHEAD ToEntity_Semplificata(OracleBradarenEntities Db, DocumentoPassivo FatturaPassiva, XmlDocument xmlDoc)
        {
            // XPath paths below are relative to the root element and carry no prefix. With
            // XmlNode.SelectSingleNode they match only elements with no namespace, and they return
            // the first match, so with several bodies only the first is read.
            System.Xml.XmlNode myXmlNode = xmlDoc.DocumentElement;
            FPHEAD entity = New_FPHEAD(FatturaPassiva);

            // Identificativo_SDI?.ToString() gives null when the identifier is absent, and that
            // null is what ToValidString receives.
            entity.VENTI1HEAD = Funzioni.ToValidString(FatturaPassiva.Identificativo_SDI?.ToString(), Db.GetMaxLength<string>(cstTableName, () => entity.VENTI1HEAD));
            entity.PAESECEDENTEHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/IdFiscaleIVA/IdPaese")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.PAESECEDENTEHEAD));
            // With ?. the Trim call is skipped when the node is missing, so ToValidString gets
            // null instead of the call throwing.
            entity.CODICECEDENTEHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/IdFiscaleIVA/IdCodice")?.InnerText.Trim(), Db.GetMaxLength<string>(cstTableName, () => entity.CODICECEDENTEHEAD));
            entity.CODFISCCEDENTEHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/CodiceFiscale")?.InnerText.Trim(), Db.GetMaxLength<string>(cstTableName, () => entity.CODFISCCEDENTEHEAD));
            entity.DENOMINAZIONEHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/Denominazione")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.DENOMINAZIONEHEAD));
            entity.NOMEHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/Nome")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.NOMEHEAD));
            entity.COGNOMEHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/Cognome")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.COGNOMEHEAD));

            // String concatenation turns a missing part into an empty string. A street with no
            // NumeroCivico gives "street, ", and both missing give ", ".
            entity.INDIRIZZOHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/Sede/Indirizzo")?.InnerText + ", " + myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/Sede/NumeroCivico")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.INDIRIZZOHEAD));
            entity.CAPHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/Sede/CAP")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.CAPHEAD));
            entity.COMUNEHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/Sede/Comune")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.COMUNEHEAD));
            entity.PROVINCIAHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/Sede/Provincia")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.PROVINCIAHEAD));
            entity.NAZIONEHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/Sede/Nazione")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.NAZIONEHEAD));
            
            // The fiscal representative block is optional. Each missing node passes null on to
            // ToValidString.
            entity.PAESERAPPRHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/RappresentanteFiscale/IdFiscaleIVA/IdPaese")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.PAESERAPPRHEAD));
            entity.CODICERAPPRHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/RappresentanteFiscale/IdFiscaleIVA/IdCodice")?.InnerText.Trim(), Db.GetMaxLength<string>(cstTableName, () => entity.CODICERAPPRHEAD));
            entity.CODFISCRAPPRHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/RappresentanteFiscale/CodiceFiscale")?.InnerText.Trim(), Db.GetMaxLength<string>(cstTableName, () => entity.CODFISCRAPPRHEAD));
            entity.DENOMRAPPRHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/RappresentanteFiscale/Denominazione")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.DENOMRAPPRHEAD));
            entity.NOMERAPPRHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/RappresentanteFiscale/Nome")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.NOMERAPPRHEAD));
            entity.COGNOMERAPPRHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/RappresentanteFiscale/Cognome")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.COGNOMERAPPRHEAD));

            // These buyer codes are read before the TD08 check below, which looks them up in the
            // negative-amount lists.
            entity.PAESECESSHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CessionarioCommittente/IdentificativiFiscali/IdFiscaleIVA/IdPaese")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.PAESECESSHEAD));
            entity.CODICECESSHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CessionarioCommittente/IdentificativiFiscali/IdFiscaleIVA/IdCodice")?.InnerText.Trim(), Db.GetMaxLength<string>(cstTableName, () => entity.CODICECESSHEAD));
            entity.CODFISCCESSHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CessionarioCommittente/IdentificativiFiscali/CodiceFiscale")?.InnerText.Trim(), Db.GetMaxLength<string>(cstTableName, () => entity.CODFISCCESSHEAD));

            // These four lookups have no null-conditional, so a missing TipoDocumento, Divisa,
            // Data or Numero node throws NullReferenceException and aborts the mapping. The type
            // is stored raw, without a length check.
            entity.TIPODOCHEAD = myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/TipoDocumento").InnerText;
            entity.MONETAHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/Divisa").InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.MONETAHEAD));
            // Only the first ten characters are parsed, exactly as yyyy-MM-dd with the invariant
            // culture. Any trailing time part is ignored, and a shorter string throws
            // ArgumentOutOfRangeException.
            entity.DATAHEAD = Funzioni.ToJulianDate(DateTime.ParseExact(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/Data").InnerText.Substring(0, 10), "yyyy-MM-dd", CultureInfo.InvariantCulture));
            entity.NUMEROHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/Numero").InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.NUMEROHEAD));
            // The simplified layout has no total element read here, so the total is always
            // computed from the whole first FatturaElettronicaBody node.
            entity.IMPORTODOCHEAD = Utility.CalcolaTotaleDocumento_Semplificata(myXmlNode.SelectSingleNode("FatturaElettronicaBody"));

            // The type is read from the XML again rather than from TIPODOCHEAD; both hold the same
            // text.
            if (myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/TipoDocumento").InnerText == "TD08")
            {
                // A buyer listed in either Costanti set by VAT code or by fiscal code keeps the
                // sign as computed. All other buyers get the absolute value.
                if (!Costanti.PartiteIVaImportiNegativi.Contains(entity.CODICECESSHEAD) &&
                    !Costanti.CodiciFiscaliImportiNegativi.Contains(entity.CODFISCCESSHEAD))
                {
                    // Turns a computed total of -150.00 into 150.00, and leaves a positive total
                    // unchanged.
                    entity.IMPORTODOCHEAD = Math.Abs(entity.IMPORTODOCHEAD);
                }
            }

            // Plain assignment replaces the single-space default. The += calls that follow append
            // pieces requested at widths 4, 2, 20, 2 and 2, 30 characters in all. The string is
            // positional, so the order of the calls must stay.
            entity.LIBERO1HEAD = Funzioni.FixLength_PadLeft(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/RegimeFiscale")?.InnerText, 4, ' ');
            entity.LIBERO1HEAD += Funzioni.FixLength_PadLeft(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/IscrizioneREA/Ufficio")?.InnerText, 2, ' ');
            entity.LIBERO1HEAD += Funzioni.FixLength_PadLeft(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/IscrizioneREA/NumeroREA")?.InnerText, 20, ' ');
            entity.LIBERO1HEAD += Funzioni.FixLength_PadLeft(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/IscrizioneREA/SocioUnico")?.InnerText, 2, ' ');
            entity.LIBERO1HEAD += Funzioni.FixLength_PadLeft(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/IscrizioneREA/StatoLiquidazione")?.InnerText, 2, ' ');

            return entity;
        }

        /// <summary>
        /// Maps the ordinary layout, where party identity sits under DatiAnagrafici and names under
        /// Anagrafica. Compared with the simplified path it also reads withholding, stamp duty,
        /// pension fund, rounding, causale and seller contacts, and it prefers the declared total
        /// to a computed one.
        /// </summary>
        private static FPHEAD ToEntity_Ordinaria(OracleBradarenEntities Db, DocumentoPassivo FatturaPassiva, XmlDocument xmlDoc)
        {
            // Same XPath rules as the simplified path: the paths are root-relative and unprefixed,
            // and only the first FatturaElettronicaBody is read.
            System.Xml.XmlNode myXmlNode = xmlDoc.DocumentElement;
            FPHEAD entity = New_FPHEAD(FatturaPassiva);

            // Same SDI identifier handling as the simplified path.
            entity.VENTI1HEAD = Funzioni.ToValidString(FatturaPassiva.Identificativo_SDI?.ToString(), Db.GetMaxLength<string>(cstTableName, () => entity.VENTI1HEAD));
            entity.PAESECEDENTEHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/IdFiscaleIVA/IdPaese")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.PAESECEDENTEHEAD));
            entity.CODICECEDENTEHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/IdFiscaleIVA/IdCodice")?.InnerText.Trim(), Db.GetMaxLength<string>(cstTableName, () => entity.CODICECEDENTEHEAD));
            entity.CODFISCCEDENTEHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/CodiceFiscale")?.InnerText.Trim(), Db.GetMaxLength<string>(cstTableName, () => entity.CODFISCCEDENTEHEAD));
            entity.DENOMINAZIONEHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/Anagrafica/Denominazione")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.DENOMINAZIONEHEAD));
            entity.NOMEHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/Anagrafica/Nome")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.NOMEHEAD));
            entity.COGNOMEHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/Anagrafica/Cognome")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.COGNOMEHEAD));

            entity.PAESERAPPRHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/RappresentanteFiscale/DatiAnagrafici/IdFiscaleIVA/IdPaese")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.PAESERAPPRHEAD));
            entity.CODICERAPPRHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/RappresentanteFiscale/DatiAnagrafici/IdFiscaleIVA/IdCodice")?.InnerText.Trim(), Db.GetMaxLength<string>(cstTableName, () => entity.CODICERAPPRHEAD));
            entity.CODFISCRAPPRHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/RappresentanteFiscale/DatiAnagrafici/CodiceFiscale")?.InnerText.Trim(), Db.GetMaxLength<string>(cstTableName, () => entity.CODFISCRAPPRHEAD));
            entity.DENOMRAPPRHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/RappresentanteFiscale/DatiAnagrafici/Anagrafica/Denominazione")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.DENOMRAPPRHEAD));
            entity.NOMERAPPRHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/RappresentanteFiscale/DatiAnagrafici/Anagrafica/Nome")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.NOMERAPPRHEAD));
            entity.COGNOMERAPPRHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/RappresentanteFiscale/DatiAnagrafici/Anagrafica/Cognome")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.COGNOMERAPPRHEAD));
            
            // Buyer codes must be filled before the TD04 sign check further down, which depends on
            // them.
            entity.PAESECESSHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CessionarioCommittente/DatiAnagrafici/IdFiscaleIVA/IdPaese")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.PAESECESSHEAD));
            entity.CODICECESSHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CessionarioCommittente/DatiAnagrafici/IdFiscaleIVA/IdCodice")?.InnerText.Trim(), Db.GetMaxLength<string>(cstTableName, () => entity.CODICECESSHEAD));
            entity.CODFISCCESSHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CessionarioCommittente/DatiAnagrafici/CodiceFiscale")?.InnerText.Trim(), Db.GetMaxLength<string>(cstTableName, () => entity.CODFISCCESSHEAD));

            // These lookups dereference without ?., so a missing node throws
            // NullReferenceException and stops the mapping.
            entity.TIPODOCHEAD = myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/TipoDocumento").InnerText;
            entity.MONETAHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/Divisa").InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.MONETAHEAD));
            // Only the first ten characters are parsed, with a yyyy-MM-dd exact match; a different
            // pattern throws FormatException.
            entity.DATAHEAD = Funzioni.ToJulianDate(DateTime.ParseExact(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/Data").InnerText.Substring(0, 10), "yyyy-MM-dd", CultureInfo.InvariantCulture));
            entity.NUMEROHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/Numero").InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.NUMEROHEAD));
            // Zero or one DatiRitenuta block is mapped. With none, every lookup returns null,
            // giving ToValidString null and Convert.ToDecimal 0. Two or more blocks cannot fit one
            // set of columns, so the else branch blanks them.
            if (myXmlNode.SelectNodes("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/DatiRitenuta").Count < 2)
            {
                // Ritenuta
                entity.TIPORITENUTAHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/DatiRitenuta/TipoRitenuta")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.TIPORITENUTAHEAD));
                // Convert.ToDecimal returns 0 for a null string but throws FormatException on an
                // empty one. The invariant culture expects a dot as the decimal separator, so
                // "20.00" reads as 20.00.
                entity.IMPORTORITENUTAHEAD = Convert.ToDecimal(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/DatiRitenuta/ImportoRitenuta")?.InnerText, CultureInfo.InvariantCulture);
                entity.ALIQRITENUTAHEAD = Convert.ToDecimal(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/DatiRitenuta/AliquotaRitenuta")?.InnerText, CultureInfo.InvariantCulture);
                entity.CAUPAGRITENUTAHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/DatiRitenuta/CausalePagamento")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.CAUPAGRITENUTAHEAD));
            }
            else
            {
                // Ritenuta
                entity.TIPORITENUTAHEAD = " ";
                // Amount and rate are zeroed and the texts set to a single space, matching
                // New_FPHEAD's defaults for these columns.
                entity.IMPORTORITENUTAHEAD = 0;
                entity.ALIQRITENUTAHEAD = 0;
                entity.CAUPAGRITENUTAHEAD = " ";
            }

            // === Bollo
            entity.BOLLOHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/DatiBollo/BolloVirtuale")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.BOLLOHEAD));
            // A missing DatiBollo leaves the amount at 0 through Convert.ToDecimal's null rule.
            entity.IMPORTOBOLLOHEAD = Convert.ToDecimal(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/DatiBollo/ImportoBollo")?.InnerText, CultureInfo.InvariantCulture);

            // === Cassa previdenziale
            entity.TIPOCASSAHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/DatiCassaPrevidenziale/TipoCassa")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.TIPOCASSAHEAD));
            // Only the first DatiCassaPrevidenziale block is read. A missing block yields 0 for
            // each decimal column here.
            entity.ALCASSAHEAD = Convert.ToDecimal(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/DatiCassaPrevidenziale/AlCassa")?.InnerText, CultureInfo.InvariantCulture);
            entity.IMPOCONTRCASSAHEAD = Convert.ToDecimal(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/DatiCassaPrevidenziale/ImportoContributoCassa")?.InnerText, CultureInfo.InvariantCulture);
            entity.IMPOCASSAHEAD = Convert.ToDecimal(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/DatiCassaPrevidenziale/ImponibileCassa")?.InnerText, CultureInfo.InvariantCulture);
            entity.ALIQIVAHEAD = Convert.ToDecimal(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/DatiCassaPrevidenziale/AliquotaIVA")?.InnerText, CultureInfo.InvariantCulture);
            entity.RITENUTAHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/DatiCassaPrevidenziale/Ritenuta")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.RITENUTAHEAD));
            entity.NATURARITENUTAHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/DatiCassaPrevidenziale/Natura")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.NATURARITENUTAHEAD));
            entity.RIFAMMRITENUTAHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/DatiCassaPrevidenziale/RiferimentoAmministrazione")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.RIFAMMRITENUTAHEAD));

            // === Ultimi dati generali
            entity.IMPORTODOCHEAD = Convert.ToDecimal(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/ImportoTotaleDocumento")?.InnerText, CultureInfo.InvariantCulture);
            entity.ARROTONDAMENTOHEAD = Convert.ToDecimal(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/Arrotondamento")?.InnerText, CultureInfo.InvariantCulture);
            entity.CAUSALEHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/Causale")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.CAUSALEHEAD));

            // A declared total of exactly 0 is treated the same as a missing one and replaced by
            // the computed value.
            if (entity.IMPORTODOCHEAD == 0)
            {
                // Runs before the TD04 check, so a computed negative total can still be made
                // positive there.
                entity.IMPORTODOCHEAD = Utility.CalcolaTotaleDocumento_Ordinaria(myXmlNode.SelectSingleNode("FatturaElettronicaBody"));
            }

            // === Dati sede
            entity.INDIRIZZOHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/Sede/Indirizzo")?.InnerText + ", " + myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/Sede/NumeroCivico")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.INDIRIZZOHEAD));
            entity.CAPHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/Sede/CAP")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.CAPHEAD));
            entity.COMUNEHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/Sede/Comune")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.COMUNEHEAD));
            entity.PROVINCIAHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/Sede/Provincia")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.PROVINCIAHEAD));
            entity.NAZIONEHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/Sede/Nazione")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.NAZIONEHEAD));
            // Contact nodes are optional. A missing one passes null to ToValidString.
            entity.TELEFONOHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/Contatti/Telefono")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.TELEFONOHEAD));
            entity.FAXHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/Contatti/Fax")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.FAXHEAD));
            entity.EMAILHEAD = Funzioni.ToValidString(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/Contatti/Email")?.InnerText, Db.GetMaxLength<string>(cstTableName, () => entity.EMAILHEAD));

            // The same rule as TD08 in the simplified path, applied to TD04. It runs after the
            // fallback total, so it sees the final amount.
            if (myXmlNode.SelectSingleNode("FatturaElettronicaBody/DatiGenerali/DatiGeneraliDocumento/TipoDocumento").InnerText == "TD04")
            {
                // A buyer listed by VAT code or by fiscal code keeps a negative total; any other
                // buyer gets its absolute value.
                if (!Costanti.PartiteIVaImportiNegativi.Contains(entity.CODICECESSHEAD) && !Costanti.CodiciFiscaliImportiNegativi.Contains(entity.CODFISCCESSHEAD))
                {
                    // For example, a total of -80.50 becomes 80.50.
                    entity.IMPORTODOCHEAD = Math.Abs(entity.IMPORTODOCHEAD);
                }
            }

            // RegimeFiscale is read under DatiAnagrafici here, unlike the simplified path. The
            // rest of the 4+2+20+2+2 layout is the same, and the first call replaces the default.
            entity.LIBERO1HEAD = Funzioni.FixLength_PadLeft(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/RegimeFiscale")?.InnerText, 4, ' ');
            entity.LIBERO1HEAD += Funzioni.FixLength_PadLeft(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/IscrizioneREA/Ufficio")?.InnerText, 2, ' ');
            entity.LIBERO1HEAD += Funzioni.FixLength_PadLeft(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/IscrizioneREA/NumeroREA")?.InnerText, 20, ' ');
            entity.LIBERO1HEAD += Funzioni.FixLength_PadLeft(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/IscrizioneREA/SocioUnico")?.InnerText, 2, ' ');
            entity.LIBERO1HEAD += Funzioni.FixLength_PadLeft(myXmlNode.SelectSingleNode("FatturaElettronicaHeader/CedentePrestatore/IscrizioneREA/StatoLiquidazione")?.InnerText, 2, ' ');

            return entity;
        }

        /// <summary>
        /// Creates the base row shared by both mapping paths: ids, file name, reception date, PDF
        /// link parts, initial states and the error flag. Every other string column starts as a
        /// single space and every other decimal as 0, so columns not read from the XML are never
        /// null.
        /// </summary>
        private static FPHEAD New_FPHEAD(DocumentoPassivo FatturaPassiva)
        {
            FPHEAD entity = new FPHEAD();

            // Both ids come from the same Documento_id. UpdateEntity later changes only
            // IDPORTALEHEAD.
            entity.IDHEAD = FatturaPassiva.Documento_id.ToString();
            entity.IDPORTALEHEAD = FatturaPassiva.Documento_id.ToString();
            entity.KEYHEAD = FatturaPassiva.Documento_key;
            entity.NOMEFILEHEAD = FatturaPassiva.NomeFile;

            entity.PAESECEDENTEHEAD = " ";
            entity.CODICECEDENTEHEAD = " ";
            entity.CODFISCCEDENTEHEAD = " ";
            entity.DENOMINAZIONEHEAD = " ";
            entity.NOMEHEAD = " ";
            entity.COGNOMEHEAD = " ";
            entity.PAESERAPPRHEAD = " ";
            entity.CODICERAPPRHEAD = " ";
            entity.CODFISCRAPPRHEAD = " ";
            entity.DENOMRAPPRHEAD = " ";
            entity.NOMERAPPRHEAD = " ";
            entity.COGNOMERAPPRHEAD = " ";
            entity.PAESECESSHEAD = " ";
            entity.CODICECESSHEAD = " ";
            entity.CODFISCCESSHEAD = " ";

            entity.TIPODOCHEAD = " ";
            entity.MONETAHEAD = " ";
            entity.DATAHEAD = 0;
            entity.NUMEROHEAD = " ";
            entity.TIPORITENUTAHEAD = " ";
            entity.IMPORTORITENUTAHEAD = 0;
            entity.ALIQRITENUTAHEAD = 0;
            entity.CAUPAGRITENUTAHEAD = " ";
            entity.BOLLOHEAD = " ";
            entity.IMPORTOBOLLOHEAD = 0;
            entity.TIPOCASSAHEAD = " ";
            entity.ALCASSAHEAD = 0;
            entity.IMPOCONTRCASSAHEAD = 0;
            entity.IMPOCASSAHEAD = 0;
            entity.ALIQIVAHEAD = 0;
            entity.RITENUTAHEAD = " ";
            entity.NATURARITENUTAHEAD = " ";
            entity.RIFAMMRITENUTAHEAD = " ";
            entity.IMPORTODOCHEAD = 0;
            entity.ARROTONDAMENTOHEAD = 0;
            entity.CAUSALEHEAD = " ";

            entity.INDIRIZZOHEAD = " ";
            entity.CAPHEAD = " ";
            entity.COMUNEHEAD = " ";
            entity.PROVINCIAHEAD = " ";
            entity.NAZIONEHEAD = " ";
            entity.TELEFONOHEAD = " ";
            entity.FAXHEAD = " ";
            entity.EMAILHEAD = " ";
            entity.APPROVAZIONEHEAD = " ";
            entity.ESERCIZIOREGHEAD = " ";
            entity.REPARTOCGHEAD = " ";
            entity.NUMEROREGCGHEAD = " ";
            entity.CHECK2HEAD = " ";

            entity.CODICI1HEAD = " ";
            entity.CODICI2HEAD = " ";
            entity.CODICI3HEAD = " ";
            entity.CODICI4HEAD = " ";
            entity.DIECI1HEAD = " ";
            entity.DIECI2HEAD = " ";
            entity.DIECI3HEAD = " ";
            entity.DIECI4HEAD = " ";
            entity.DIECI5HEAD = " ";
            entity.VENTI1HEAD = " ";
            entity.VENTI2HEAD = " ";
            entity.VENTI3HEAD = " ";
            entity.VENTI4HEAD = " ";
            entity.VENTI5HEAD = " ";
            entity.LIBERO1HEAD = " ";
            entity.LIBERO2HEAD = " ";
            entity.LIBERO3HEAD = " ";

            entity.FILLER1HEAD = " ";
            entity.FILLER2HEAD = " ";
            entity.FILLER3HEAD = " ";
            entity.STRINGAHEAD = " ";
            // Reception date uses the same Julian conversion as DATAHEAD, stored here as a
            // decimal.
            entity.NUMERO1HEAD = Funzioni.ToJulianDate(FatturaPassiva.Data_Ricezione_Intermediario);
            
            // Building the row throws if PublicPdfLink is not an absolute URI, so an invoice
            // without a valid link cannot be mapped at all.
            Uri myUri = new Uri(FatturaPassiva.PublicPdfLink);
            entity.HOSTHEAD = myUri.Scheme + "://" + myUri.Authority;
            entity.PATHANDQUERYHEAD = myUri.PathAndQuery;
            
            // New rows always start in the "to update" state of both enumerations.
            entity.STATOHEAD = (int)enmStatoDocumentoPassivoBradaren.PRIRORIO_DaAggiornare;
            entity.AGGIORNAMENTOHEAD = (int)enmStatoAggiornamentoDocumento.DaAggiornare;

            // Only enmBoolean.True sets "Y"; any other value leaves a single space.
            entity.CHECK1HEAD = FatturaPassiva.enmInErrore == enmBoolean.True ? "Y" : " ";

            return entity;
        }
    }
}
