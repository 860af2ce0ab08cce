/*
 * Validates a simplified invoice with FluentValidation by running the library's header validator
 * on the header. It then runs the library's body validator on each body element separately.
 */
using FatturaElettronica.Semplificata;
using FatturaElettronica.Validators.Semplificata;
using FluentValidation;

namespace FatturaElettronicaLogic.Models.JalnorixFattura.Validator
{
    public class JalnorixFatturaSemplificataValidator : AbstractValidator<FatturaSemplificata>
    {
        public JalnorixFatturaSemplificataValidator()
        {
            RuleFor(dt => dt.FatturaElettronicaHeader)
                .SetValidator(new FatturaElettronicaHeaderValidator());

            RuleForEach(dt => dt.FatturaElettronicaBody)
                .SetValidator(new FatturaElettronicaBodyValidator());
        }
    }
}
