namespace PRIRORIO.Shared.Classi
{
    /// <summary>
    /// Values of FPHEAD.AGGIORNAMENTOHEAD: DaAggiornare marks a header whose state is still to be
    /// sent to the portal; Aggiornato is written back once it has been sent.
    /// </summary>
    public enum enmStatoAggiornamentoDocumento
    {
        Aggiornato = 0,
        DaAggiornare = 1
    }
}
