namespace FatturaElettronicaDB.Model
{
    /// <summary>
    /// State of an invoice at the provider, stored as an integer in FatturaAruba.InvoiceStatus;
    /// InvoiceStatusDescription maps each member to its text.
    /// </summary>
    public enum InvoiceStatus
    {
        Sospesa,
        PresaInCarico,
        ErroreElaborazione,
        Inviata,
        Scartata,
        NonConsegnata,
        RecapitoImpossibile,
        Consegnata,
        Accettata,
        Rifiutata,
        DecorrenzaTermini,
        Ricevuta
    }
}
