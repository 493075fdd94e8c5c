using System.ComponentModel.DataAnnotations;

namespace PRIRORIO.Enums
{
    /// <summary>
    /// Values are implicit and run 0 to 11 in declaration order, so inserting or reordering members
    /// changes every stored number after the change. Only fatatt (9) and fatpas (11) are not marked
    /// unused in the existing comments; the unused members still hold their positions and cannot be
    /// removed without shifting those two.
    /// </summary>
    public enum enmRelatedCodTipoDoc
    {
        riccon, // NON UTILIZZATO. RICEVUTA DI CONSEGNA (entro cinque giorni lavorativi dalla data di ricezione del file trasmesso dal SDI, al soggetto che ha trasmesso il file).
        mancon, // NON UTILIZZATO. NOTIFICA DI MANCATA CONSEGNA (entro cinque giorni lavorativi dalla data di ricezione del file trasmesso dal SDI, al soggetto che ha trasmesso il file)
        notese, // NON UTILIZZATO. NOTIFICA DI ESITO (entro cinque giorni lavorativi dalla data di ricezione del file trasmesso dal SDI, al soggetto che ha trasmesso il file)
        notsca, // NON UTILIZZATO. NOTIFICA DI SCARTO (entro cinque giorni lavorativi dalla data di ricezione del file trasmesso dal SDI, al soggetto che ha trasmesso il file)
        notter, // NON UTILIZZATO. NOTIFICA DI DECORRENZA TERMINI (entro cinque giorni lavorativi dalla data di ricezione del file trasmesso dal SDI, al soggetto che ha trasmesso il file)
        imprec, // NON UTILIZZATO. IMPOSSIBILITA' DI RECAPITO (entro cinque giorni lavorativi dalla data di ricezione del file trasmesso dal SDI, al soggetto che ha trasmesso il file)
        scacom, // NON UTILIZZATO. NOTIFICA DI SCARTO ESITO COMMITTENTE (entro cinque giorni lavorativi dalla data di ricezione del file ricevuto dallo SDI, al cessionario/committente)
        esecom, // NON UTILIZZATO. ESITO COMMITTENTE (entro dieci giorni lavorativi dalla data di trasmissione da parte dello SDI, al cedente/prestatore, per il tramite del medesimo SDI)
        metatt, // NON UTILIZZATO. METADATI FATTURE (relativamente alle fatture sorgente di dati o eventi fiscali gestionali, dal primo gennaio dell'anno successivo a quello di emissione, entro il 31 gennaio 2018 sul portale Entratel https ://telematici.agenziaentrate.gov.it/Cessazione2016/ClickGiorno.htm)
        /// <summary>
        /// Value 9.
        /// </summary>
        fatatt, // IDENTIFICATIVO DOCUMENTO ORIGINALE seguito dal PROGRESSIVO DI UNIVOCITA
        metpas, // NON UTILIZZATO. METADATI FATTURE (relativamente alle fatture ricevute per l'operatore IVA dall'SDI di trasmissione)
        /// <summary>
        /// Value 11, the last member.
        /// </summary>
        fatpas  // IDENTIFICATIVO DOCUMENTO ORIGINALE seguito dal PROGRESSIVO DI UNIVOCITA
    }
}
