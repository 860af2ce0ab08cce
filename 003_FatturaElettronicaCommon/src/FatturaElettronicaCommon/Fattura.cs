/*
 * Declares two enums: a five-value filter whose Display attributes give each value a label, and a
 * two-value preview choice.
 */
using System.ComponentModel.DataAnnotations;

namespace FatturaElettronicaCommon
{
    public enum StatoFatturaRicevutaFiltro
    {
        [Display(Name = "Tutte")]
        Tutte,

        [Display(Name = "Lette")]
        Lette,

        [Display(Name = "Non Lette")]
        NonLette,

        [Display(Name = "Stampate")]
        Stampate,

        [Display(Name = "Non Stampate")]
        NonStampate
    }

    public enum TipoPreview
    {
        /// <summary>
        /// As the first member, Default has value zero, so an unset TipoPreview holds it.
        /// </summary>
        Default,
        Ministeriale
    }
}
