/*
 * Lists the invoice filter choices, with fixed values 0 to 4; each Display name gives the label
 * text for its member.
 */
using System.ComponentModel.DataAnnotations;

namespace FatturaElettronicaCommon
{
    public enum StatoFatturaFiltro
    {
        [Display(Name = "Tutte")]
        Tutte = 0,

        [Display(Name = "Con Errore")]
        ConErrore = 1,

        [Display(Name = "In attesa SDI")]
        AttesaSDI = 2,

        [Display(Name = "Consegnate")]
        Consegnate = 3,

        [Display(Name = "Non Recapitabili")]
        NonRecapitabili = 4
    }
}
