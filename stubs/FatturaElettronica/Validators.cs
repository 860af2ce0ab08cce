// Stand-in for the FatturaElettronica invoice library (not served by the registry): FluentValidation
// validators with FatturaPA rules for the values the stand-in models. Error codes are the SDI ones:
// 00200 for a value that breaks the format, the specific code for the SDI content checks.
using System;
using System.Linq;
using FatturaElettronica.Common;
using FluentValidation;
using Ord = FatturaElettronica.Ordinaria;
using Smp = FatturaElettronica.Semplificata;

namespace FatturaElettronica.Validators
{
    static class Regole
    {
        public const string Formato = "00200";

        public static readonly string[] TipiDocumento =
        {
            "TD01", "TD02", "TD03", "TD04", "TD05", "TD06", "TD16", "TD17", "TD18", "TD19", "TD20",
            "TD21", "TD22", "TD23", "TD24", "TD25", "TD26", "TD27", "TD28"
        };

        public static readonly string[] TipiDocumentoSemplificata = { "TD07", "TD08", "TD09" };

        public static bool Presente(string s) { return !string.IsNullOrWhiteSpace(s); }

        public static IRuleBuilderOptions<T, string> Obbligatorio<T>(this IRuleBuilder<T, string> r, string campo)
        {
            return r.NotEmpty().WithErrorCode(Formato).WithMessage(campo + " obbligatorio");
        }
    }

    public class IdFiscaleIVAValidator : AbstractValidator<IdFiscaleIVA>
    {
        public IdFiscaleIVAValidator()
        {
            RuleFor(x => x.IdPaese).Obbligatorio("IdPaese");
            RuleFor(x => x.IdPaese).Matches("^[A-Z]{2}$").WithErrorCode(Regole.Formato)
                .WithMessage("IdPaese deve essere un codice ISO 3166-1 alpha-2 di due lettere maiuscole");
            RuleFor(x => x.IdCodice).Obbligatorio("IdCodice");
            RuleFor(x => x.IdCodice).MaximumLength(28).WithErrorCode(Regole.Formato)
                .WithMessage("IdCodice non può superare 28 caratteri");
            RuleFor(x => x.IdCodice).Matches("^[0-9]{11}$").When(x => x.IdPaese == "IT").WithErrorCode(Regole.Formato)
                .WithMessage("La partita IVA italiana deve contenere 11 cifre");
        }
    }

    public class AnagraficaValidator : AbstractValidator<Anagrafica>
    {
        public AnagraficaValidator()
        {
            RuleFor(x => x.Denominazione).Must((a, d) => Regole.Presente(d) != (Regole.Presente(a.Nome) || Regole.Presente(a.Cognome)))
                .WithErrorCode(Regole.Formato).WithMessage("Indicare la Denominazione oppure Nome e Cognome, non entrambi");
            RuleFor(x => x.Nome).Obbligatorio("Nome").When(x => !Regole.Presente(x.Denominazione));
            RuleFor(x => x.Cognome).Obbligatorio("Cognome").When(x => !Regole.Presente(x.Denominazione));
            RuleFor(x => x.Denominazione).MaximumLength(80).WithErrorCode(Regole.Formato)
                .WithMessage("Denominazione non può superare 80 caratteri");
        }
    }

    public class DatiAnagraficiValidator : AbstractValidator<DatiAnagrafici>
    {
        /// <param name="cedente">The seller needs its VAT number and its tax regime; the buyer needs either tax code (00417).</param>
        public DatiAnagraficiValidator(bool cedente)
        {
            RuleFor(x => x.IdFiscaleIVA).SetValidator(new IdFiscaleIVAValidator())
                .When(x => cedente || Regole.Presente(x.IdFiscaleIVA.IdCodice) || Regole.Presente(x.IdFiscaleIVA.IdPaese));
            RuleFor(x => x.CodiceFiscale).Matches("^[A-Z0-9]{11,16}$").WithErrorCode(Regole.Formato)
                .WithMessage("CodiceFiscale deve avere da 11 a 16 caratteri alfanumerici maiuscoli");
            RuleFor(x => x.Anagrafica).SetValidator(new AnagraficaValidator());
            RuleFor(x => x.RegimeFiscale).Obbligatorio("RegimeFiscale").When(x => cedente);
            RuleFor(x => x.RegimeFiscale).Matches("^RF(0[1-9]|1[0-9])$").When(x => cedente).WithErrorCode(Regole.Formato)
                .WithMessage("RegimeFiscale non valido (RF01-RF19)");
            RuleFor(x => x.CodiceFiscale).Must((d, cf) => Regole.Presente(cf) || Regole.Presente(d.IdFiscaleIVA.IdCodice))
                .When(x => !cedente).WithErrorCode("00417")
                .WithMessage("Il cessionario/committente deve avere l'IdFiscaleIVA o il CodiceFiscale");
        }
    }

    public class DatiTrasmissioneValidator<T> : AbstractValidator<T> where T : DatiTrasmissioneBase
    {
        /// <param name="lunghezze">FormatoTrasmissione allowed, each with the length of its CodiceDestinatario.</param>
        public DatiTrasmissioneValidator(string codiceLunghezza, params Tuple<string, int>[] lunghezze)
        {
            RuleFor(x => x.FormatoTrasmissione).Must(f => lunghezze.Any(l => l.Item1 == f)).WithErrorCode(Regole.Formato)
                .WithMessage("FormatoTrasmissione non valido: ammessi " + string.Join(", ", lunghezze.Select(l => l.Item1)));
            RuleFor(x => x.CodiceDestinatario).Obbligatorio("CodiceDestinatario");
            RuleFor(x => x.CodiceDestinatario)
                .Must((d, c) => c == null || !lunghezze.Any(l => l.Item1 == d.FormatoTrasmissione) || lunghezze.First(l => l.Item1 == d.FormatoTrasmissione).Item2 == c.Length)
                .WithErrorCode(codiceLunghezza).WithMessage("La lunghezza del CodiceDestinatario non è coerente con il FormatoTrasmissione");
            RuleFor(x => x.PECDestinatario).Empty().When(x => x.CodiceDestinatario != "0000000").WithErrorCode("00426")
                .WithMessage("PECDestinatario va indicato solo con CodiceDestinatario 0000000");
        }
    }

    public class DatiGeneraliDocumentoValidator<T> : AbstractValidator<T> where T : DatiGeneraliDocumentoBase
    {
        public DatiGeneraliDocumentoValidator(string[] tipi)
        {
            RuleFor(x => x.TipoDocumento).Obbligatorio("TipoDocumento");
            RuleFor(x => x.TipoDocumento).Must(t => t == null || tipi.Contains(t)).WithErrorCode(Regole.Formato)
                .WithMessage("TipoDocumento non valido: ammessi " + string.Join(", ", tipi));
            RuleFor(x => x.Divisa).Obbligatorio("Divisa");
            RuleFor(x => x.Divisa).Matches("^[A-Z]{3}$").WithErrorCode(Regole.Formato).WithMessage("Divisa deve essere un codice ISO 4217 di tre lettere");
            RuleFor(x => x.Data).NotEqual(DateTime.MinValue).WithErrorCode(Regole.Formato).WithMessage("Data obbligatoria");
            RuleFor(x => x.Data).LessThanOrEqualTo(x => DateTime.Today).WithErrorCode("00403")
                .WithMessage("La data della fattura non può essere successiva alla data di trasmissione");
            RuleFor(x => x.Numero).Obbligatorio("Numero");
            RuleFor(x => x.Numero).MaximumLength(20).WithErrorCode(Regole.Formato).WithMessage("Numero non può superare 20 caratteri");
            RuleFor(x => x.Numero).Must(n => n == null || n.Any(char.IsDigit)).WithErrorCode("00425")
                .WithMessage("Il numero della fattura deve contenere almeno un carattere numerico");
        }
    }

    public class AllegatiValidator<T> : AbstractValidator<T> where T : AllegatiBase
    {
        public AllegatiValidator()
        {
            RuleFor(x => x.NomeAttachment).Obbligatorio("NomeAttachment");
            RuleFor(x => x.NomeAttachment).MaximumLength(60).WithErrorCode(Regole.Formato).WithMessage("NomeAttachment non può superare 60 caratteri");
            RuleFor(x => x.Attachment).NotEmpty().WithErrorCode(Regole.Formato).WithMessage("Attachment obbligatorio");
        }
    }

    /// <summary>
    /// This stub checks only DatiTrasmissione, the DatiAnagrafici of both parties, each body's
    /// DatiGeneraliDocumento and its Allegati. The library's validator also checks the rest of the
    /// invoice, such as DatiBeniServizi with its lines and DatiRiepilogo, and DatiPagamento, so an
    /// invoice that passes here can still fail there.
    /// </summary>
    public class FatturaOrdinariaValidator : AbstractValidator<Ord.FatturaOrdinaria>
    {
        public FatturaOrdinariaValidator()
        {
            RuleFor(x => x.FatturaElettronicaHeader.DatiTrasmissione)
                .SetValidator(new DatiTrasmissioneValidator<Ord.FatturaElettronicaHeader.DatiTrasmissione.DatiTrasmissione>("00427",
                    Tuple.Create("FPA12", 6), Tuple.Create("FPR12", 7)))
                .OverridePropertyName("FatturaElettronicaHeader.DatiTrasmissione");
            RuleFor(x => x.FatturaElettronicaHeader.CedentePrestatore.DatiAnagrafici).SetValidator(new DatiAnagraficiValidator(true))
                .OverridePropertyName("FatturaElettronicaHeader.CedentePrestatore.DatiAnagrafici");
            RuleFor(x => x.FatturaElettronicaHeader.CessionarioCommittente.DatiAnagrafici).SetValidator(new DatiAnagraficiValidator(false))
                .OverridePropertyName("FatturaElettronicaHeader.CessionarioCommittente.DatiAnagrafici");
            RuleFor(x => x.FatturaElettronicaBody).NotEmpty().WithErrorCode(Regole.Formato).WithMessage("FatturaElettronicaBody obbligatorio");
            RuleForEach(x => x.FatturaElettronicaBody).ChildRules(b =>
            {
                b.RuleFor(x => x.DatiGenerali.DatiGeneraliDocumento)
                    .SetValidator(new DatiGeneraliDocumentoValidator<Ord.FatturaElettronicaBody.DatiGenerali.DatiGeneraliDocumento>(Regole.TipiDocumento))
                    .OverridePropertyName("DatiGenerali.DatiGeneraliDocumento");
                b.RuleForEach(x => x.Allegati).SetValidator(new AllegatiValidator<Ord.FatturaElettronicaBody.Allegati.Allegati>());
            });
        }
    }
}

namespace FatturaElettronica.Validators.Semplificata
{
    public class FatturaElettronicaHeaderValidator : AbstractValidator<Smp.FatturaElettronicaHeader.FatturaElettronicaHeader>
    {
        public FatturaElettronicaHeaderValidator()
        {
            RuleFor(x => x.DatiTrasmissione)
                .SetValidator(new DatiTrasmissioneValidator<Smp.FatturaElettronicaHeader.DatiTrasmissione.DatiTrasmissione>("00311", Tuple.Create("FSM10", 7)));
            RuleFor(x => x.CedentePrestatore.IdFiscaleIVA).SetValidator(new IdFiscaleIVAValidator())
                .OverridePropertyName("CedentePrestatore.IdFiscaleIVA");
            RuleFor(x => x.CedentePrestatore.Denominazione)
                .Must((h, d) => Regole.Presente(d) || Regole.Presente(h.CedentePrestatore.Nome) && Regole.Presente(h.CedentePrestatore.Cognome))
                .OverridePropertyName("CedentePrestatore.Denominazione").WithErrorCode(Regole.Formato)
                .WithMessage("Indicare la Denominazione oppure Nome e Cognome del cedente/prestatore");
            RuleFor(x => x.CessionarioCommittente.IdentificativiFiscali)
                .Must(i => Regole.Presente(i.IdFiscaleIVA.IdCodice) || Regole.Presente(i.CodiceFiscale))
                .OverridePropertyName("CessionarioCommittente.IdentificativiFiscali").WithErrorCode("00431")
                .WithMessage("Il cessionario/committente deve avere l'IdFiscaleIVA o il CodiceFiscale");
            RuleFor(x => x.CessionarioCommittente.IdentificativiFiscali.IdFiscaleIVA).SetValidator(new IdFiscaleIVAValidator())
                .When(x => Regole.Presente(x.CessionarioCommittente.IdentificativiFiscali.IdFiscaleIVA.IdCodice))
                .OverridePropertyName("CessionarioCommittente.IdentificativiFiscali.IdFiscaleIVA");
        }
    }

    /// <summary>
    /// In this stub the body of a simplified invoice is checked only on DatiGeneraliDocumento and
    /// Allegati, while the library's validator also checks DatiBeniServizi.
    /// </summary>
    public class FatturaElettronicaBodyValidator : AbstractValidator<Smp.FatturaElettronicaBody.FatturaElettronicaBody>
    {
        public FatturaElettronicaBodyValidator()
        {
            RuleFor(x => x.DatiGenerali.DatiGeneraliDocumento)
                .SetValidator(new DatiGeneraliDocumentoValidator<Smp.FatturaElettronicaBody.DatiGenerali.DatiGeneraliDocumento>(Regole.TipiDocumentoSemplificata))
                .OverridePropertyName("DatiGenerali.DatiGeneraliDocumento");
            RuleForEach(x => x.Allegati).SetValidator(new AllegatiValidator<Smp.FatturaElettronicaBody.Allegati.Allegati>());
        }
    }
}
