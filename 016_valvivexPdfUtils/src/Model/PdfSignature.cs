/*
 * Details of one signature as GetSignature fills them in. State starts as NotSigned until it is
 * set, and ToString puts every field on one line.
 */
using System;

namespace valvivex.Pdf.Utils.Model
{
    public class PdfSignature
    {
        public string Name { get; set; }

        public DateTime Date { get; set; }

        public string Signer { get; set; }

        public string Country { get; set; }

        public string Unit { get; set; }

        public string Organization { get; set; }

        public SignatureState State { get; set; }

        public PdfSignature()
        {
            this.State = SignatureState.NotSigned;
        }

        public override string ToString()
        {
            return $"Name: {Name}; Date:{Date}; Signer:{Signer}; Country:{Country};Unit:{Unit}; Organization:{Organization}; State:{State.ToString()} ";
        }
    }
}
