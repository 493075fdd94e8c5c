using PRIRORIO.Enums;
using PRIRORIO.Shared.Code;
using System;
using System.Xml;

namespace PRIRORIO.Shared
{
    /// <summary>
    /// FEADPTB.TB_Fatture
    /// </summary>
    public class DocumentoPassivo
    {
        public Guid Documento_id { get; set; }

        public string Documento_key { get; set; }

        public string NomeFile { get; set; }
        public string Xml { get; set; }

        /// <summary>
        /// AOL, a differenza del campo in SpagicLegacy, contiene solo la data.
        /// </summary>
        public DateTime Data_Ricezione_Intermediario { get; set; }

        /// <summary>
        /// IdentificativoSdi da FatturaElettronicaTypeAOL
        /// </summary>
        public long? Identificativo_SDI { get; set; }

        public PRIRORIO.Enums.enmStatoElaborazioneDocumento enmStatoElaborazione { get; set; }
        
        public string Note { get; set; }
        public string PublicPdfLink { get; set; }

        public PRIRORIO.Enums.enmBoolean enmInErrore { get; set; }
        public PRIRORIO.Enums.enmStatoDocumentoPassivoBradaren enmStatoBradaren { get; set; }


        /// <summary>
        /// idme che si vede in website Spagic nella lista dei documenti passivi
        /// </summary>
        public string Registrazione_Esercizio { get; set; }

        /// <summary>
        /// idme che si vede in website Spagic nella lista dei documenti passivi
        /// </summary>
        public string Registrazione_Reparto { get; set; }

        /// <summary>
        /// idme che si vede in website Spagic nella lista dei documenti passivi
        /// </summary>
        public string Registrazione_Numero { get; set; }

        /// <summary>
        /// Parses the stored Xml on every call. Callers that already hold a parsed document can use
        /// the overload below to avoid parsing twice.
        /// </summary>
        public enmFormatoTrasmissioneSdi GetFormatoTrasmissioneSdi()
        {
            System.Xml.XmlDocument doc = GetXmlDocument();
            return GetFormatoTrasmissioneSdi(doc);
        }

        /// <summary>
        /// Requires the FormatoTrasmissione element under the document root. If it is missing,
        /// reading InnerText throws NullReferenceException. The text must match an enum member name
        /// exactly, case included, or Enum.Parse throws ArgumentException.
        /// </summary>
        public enmFormatoTrasmissioneSdi GetFormatoTrasmissioneSdi(System.Xml.XmlDocument XmlDocument)
        {
            //Esempio: FatturaPA, FatturaOrdinaria, FatturaSemplicePA
            string formatoTrasmissione = XmlDocument.DocumentElement.SelectSingleNode("FatturaElettronicaHeader/DatiTrasmissione/FormatoTrasmissione").InnerText;
            return (enmFormatoTrasmissioneSdi)Enum.Parse(typeof(enmFormatoTrasmissioneSdi), formatoTrasmissione);
        }

        /// <summary>
        /// Null parts concatenate as empty strings, so a record with no registration gives two
        /// spaces rather than null. Example: "E R 15".
        /// </summary>
        public string RiferimentoRegistrazione()
        {
            return Registrazione_Esercizio + " " + Registrazione_Reparto + " " + Registrazione_Numero;
        }

        /// <summary>
        /// Fails on a null or malformed Xml value, because loading goes through Code.Xml.
        /// </summary>
        public XmlDocument GetXmlDocument()
        {
            return Code.Xml.LoadXml(Xml);
        }
    }

    /// <summary>
    /// Carries the file name together with its unsigned and signed byte content.
    /// </summary>
    public class JsonPostFileXml
    {
        public string FileName { get; set; }
        public byte[] UnsignedBytes { get; set; }
        public byte[] SignedBytes { get; set; }
    }
}
