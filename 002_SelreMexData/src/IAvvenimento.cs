/*
 * Contract for an event keyed by a palinsesto code and an avvenimento code that is also a
 * collection of bets, with lookups of bets by their codes.
 */
using System;
using System.Collections.Generic;

namespace SelreMex.Data
{
    public interface IAvvenimento :
        IEquatable<IAvvenimento>,
        IComparable<IAvvenimento>,
        ICollection<IScommessa>
    {
        int CodicePalinsesto { get; }
        int CodiceAvvenimento { get; }
        string Descrizione { get; set; }
        DateTime Data { get; set; }

        bool Equals(int codicePalinsesto, int codiceAvvenimento);

        bool Contains(int codiceScommessa, int? informazioneAggiuntiva = null);

        IScommessa this[int codiceScommessa, int? informazioneAggiuntiva = null] { get; }
    }
}
