namespace FatturaElettronicaLogic.Models.JalnorixFattura
{
    public enum JalnorixFormatoFattura
    {
        /// <summary>
        /// Starts at 1, so default(JalnorixFormatoFattura) is 0 and matches neither format.
        /// </summary>
        ordinaria = 1, semplificata = 2
    }
}
