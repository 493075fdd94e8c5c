namespace PRIRORIO.Enums
{
    /// <summary>
    /// The hundreds place groups the members by prefix: Intermediario_ in 1–7, SDI_ in 101–108,
    /// PRIRORIO_ in 201–205. Keep new members in their band. Zero, DaElaborare, is the default.
    /// </summary>
    public enum enmStatoTrasmissioneDocumentoAttivo
    {
        DaElaborare = 0,
        Intermediario_Scartato = 1,
        Intermediario_MancataConsegna = 2,
        Intermediario_TrasmessoAlloSDI = 3,
        Intermediario_ErroreValidazione = 4,
        Intermediario_Ricevuto = 6,
        Intermediario_DaTrasmettere = 7,
        SDI_Scartato = 101,
        SDI_ConsegnatoAlClientePR = 102,
        SDI_ConsegnatoAlClientePA = 103,
        SDI_MancataConsegnaAlCliente = 104,
        SDI_AccettatoDalCliente = 105,
        SDI_RifiutatoDalCliente = 106,
        SDI_DecorrenzaTermini = 107,
        SDI_MancatoRecapito = 108,
        PRIRORIO_TrasmessoIntermediario = 201,
        PRIRORIO_ErroreTrasmissione = 204,
        PRIRORIO_ErroreValidazione = 205
    }
}
