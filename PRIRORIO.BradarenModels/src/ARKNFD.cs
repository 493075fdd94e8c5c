/*
 * Holds one ARKNFD record and refreshes it from a Shared.SdiDocumentoAttivo. Two enum properties
 * map to the stored status columns: the transmission status as an int cast, the intermediary
 * status as the member name. UpdateEntityFrom copies processing, error, transmission and
 * intermediary data, storing each timestamp as a Julian date plus an HHmmss time string, and
 * splits the public PDF link into host and path.
 */
using System;
using System.Linq.Expressions;
using PRIRORIO.Enums;

using static PRIRORIO.BradarenModels.Code.Funzioni;

namespace PRIRORIO.BradarenModels
{
    public class ARKNFD
    {
        public string NOMEFILENFD { get; set; }
        public int DATACREAZIONENFD { get; set; }
        public string TIMECREAZIONENFD { get; set; }
        public int STATOELABORAZIONENFD { get; set; }
        public int DATAELABORAZIONENFD { get; set; }
        public string TIMEELABORAZIONENFD { get; set; }
        public int ERRORENFD { get; set; }
        public string DESCRERRORENFD { get; set; }
        public int STATOTRASMISSIONENFD { get; set; }
        public int DATATRASMISSIONENFD { get; set; }
        public string TIMETRASMISSIONENFD { get; set; }
        public string STATOINTERMEDIARIONFD { get; set; }
        public int DATAINTERMEDIARIONFD { get; set; }
        public string TIMEINTERMEDIARIONFD { get; set; }
        public string CAMPODINAMICONFD { get; set; }
        public string HOSTNFD { get; set; }
        public string PATHANDQUERYNFD { get; set; }

        public Enums.enmStatoTrasmissioneDocumentoAttivo enmStatoTrasmissione
        {
            get => (Enums.enmStatoTrasmissioneDocumentoAttivo)STATOTRASMISSIONENFD;
            set => STATOTRASMISSIONENFD = (int)value;
        }
        public Enums.enmStatoDocumentoIntermediario enmStatoDocumentoIntermediario
        {
            // Enum.Parse throws if the column is null or holds text that is neither a member name
            // nor a number.
            get => (Enums.enmStatoDocumentoIntermediario)Enum.Parse(typeof(Enums.enmStatoDocumentoIntermediario), STATOINTERMEDIARIONFD);
            set => STATOINTERMEDIARIONFD = value.ToString();
        }
        public void UpdateEntityFrom(OracleBradarenEntities Db, Shared.SdiDocumentoAttivo SdiFatturaAttiva)
        {
            STATOELABORAZIONENFD = SdiFatturaAttiva.enmStatoElaborazione.Value();
            DATAELABORAZIONENFD = SdiFatturaAttiva.Data_Elaborazione_Fine.ToJulianDate();
            // A null end time leaves the previous time string in place. A value such as 14:05:09
            // becomes "140509".
            TIMEELABORAZIONENFD = SdiFatturaAttiva.Data_Elaborazione_Fine.HasValue ? SdiFatturaAttiva.Data_Elaborazione_Fine.Value.ToString("HHmmss") : TIMEELABORAZIONENFD;
            ERRORENFD = Convert.ToInt32(SdiFatturaAttiva.InErrore);
            // The description is passed to ToValidString with the maximum length Db reports for
            // the column mapped to DESCRERRORENFD.
            DESCRERRORENFD = ToValidString(SdiFatturaAttiva.Errore_Descrizione, Db.GetMaxLength<string>("ARKNFD", () => DESCRERRORENFD));
            STATOTRASMISSIONENFD = SdiFatturaAttiva.enmStatoTrasmissione.Value();
            DATATRASMISSIONENFD = SdiFatturaAttiva.Data_InvioSDI.ToJulianDate();
            TIMETRASMISSIONENFD = SdiFatturaAttiva.Data_InvioSDI.HasValue ? SdiFatturaAttiva.Data_InvioSDI.Value.ToString("HHmmss") : TIMETRASMISSIONENFD;
            DATAINTERMEDIARIONFD = SdiFatturaAttiva.Data_InvioIntermediario.ToJulianDate();
            TIMEINTERMEDIARIONFD = SdiFatturaAttiva.Data_InvioIntermediario.HasValue ? SdiFatturaAttiva.Data_InvioIntermediario.Value.ToString("HHmmss") : TIMEINTERMEDIARIONFD;

            Uri uri = new Uri(SdiFatturaAttiva.PublicPdfLink);
            HOSTNFD = uri.Scheme + "://" + uri.Authority;
            PATHANDQUERYNFD = uri.PathAndQuery;
        }
    }
}
