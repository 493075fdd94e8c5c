using PRIRORIO.Enums;
using System;

namespace PRIRORIO.Shared
{
    /// <summary>
    /// FEADPTB.TB_Alias_File
    /// </summary>
    public class SdiDocumentoAttivo
    {
        /// <summary>
        /// Exception Message, File Not Signed, Prefix_yyyyMMdd-HHmmss_fff (yyyyMMdd-HHmmss_fff), ...
        /// </summary>
        public string NomeFile { get; set; }
        /// <summary>
        /// Null while the document has not reached that step.
        /// </summary>
        public DateTime? Data_InvioIntermediario { get; set; }
        public DateTime? Data_InvioSDI { get; set; }
        public DateTime? Data_Elaborazione_Fine { get; set; }
        /// <summary>
        /// Null until the exchange system assigns an identifier.
        /// </summary>
        public long? Identificativo_SDI { get; set; }

        public enmStatoElaborazioneDocumento enmStatoElaborazione { get; set; }

        /// <summary>
        /// dbo.TB_Vend_Fatture.enm_Stato_Trasmissione su Spagic.
        /// </summary>
        public enmStatoTrasmissioneDocumentoAttivo enmStatoTrasmissione { get; set; }

        /// <remarks>
        /// La valorizzazione di questo campo, avviene con la lettura di un messaggio (notifica) NS (notifica di scarto) in base al fatto che l’SDI ha riscontrato o meno un errore di validazione del documento riferito all’invio da noi effettuato (es. pacchetto ben formato ma partita IVA sconosciuta). 
        /// </remarks>
        public bool InErrore { get; set; }
        /// <summary>
        /// Only meaningful when InErrore is true.
        /// </summary>
        public string Errore_Descrizione { get; set; }
        public string PublicPdfLink { get; set; }
    }
}
