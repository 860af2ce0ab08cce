/*
 * Invoice send states; DaInviare is 0, so it is the default value.
 */
namespace FatturaElettronicaLogic.Models
{
    public enum StatoFattura
    {
        DaInviare = 0, Inviata = 1, Ricevuta = 2
    }
}
