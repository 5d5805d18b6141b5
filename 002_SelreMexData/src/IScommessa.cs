/*
 * Contract for a bet keyed by CodiceScommessa and InformazioneAggiuntiva that also collects its
 * outcomes, which can be looked up by byte code.
 */
using System;
using System.Collections.Generic;

namespace SelreMex.Data
{
    public interface IScommessa :
        IEquatable<IScommessa>,
        IComparable<IScommessa>,
        ICollection<IEsito>
    {
        int CodiceScommessa { get; }
        int InformazioneAggiuntiva { get; }
        string Descrizione { get; set; }

        bool Equals(int codiceScommessa, int? informazioneAggiuntiva = null);

        bool Contains(byte codice);

        IEsito this[byte codice] { get; }
    }
}
