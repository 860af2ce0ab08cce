// Stand-in for the FatturaElettronica invoice library (not served by the registry): format codes.
namespace FatturaElettronica.Defaults
{
    /// <summary>FormatoTrasmissione codes of the FatturaPA formats.</summary>
    public static class FormatoTrasmissione
    {
        public static string PubblicaAmministrazione { get { return "FPA12"; } }
        public static string Privati { get { return "FPR12"; } }
        public static string Semplificata { get { return "FSM10"; } }
    }

    public enum Instance
    {
        PubblicaAmministrazione,
        Privati,
        Semplificata
    }
}
