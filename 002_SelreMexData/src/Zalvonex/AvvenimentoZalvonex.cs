/*
 * Extends the event with extra settings and with bet lookups that can also filter on the live
 * flag. Identity, hash code and ordering stay those of Avvenimento, based only on the two codes.
 * The three-argument Contains and indexer read the inherited scommesse set directly. When isLive
 * is null they match like the base lookups; otherwise they treat each bet as IScommessaZalvonex
 * and use its three-argument Equals.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Collections;

namespace SelreMex.Data.Zalvonex
{
    [Serializable()]
    public class AvvenimentoZalvonex : Avvenimento, IAvvenimentoZalvonex
    {
        public AvvenimentoZalvonex(int codicePalinsesto, int codiceAvvenimento)
            : base(codicePalinsesto, codiceAvvenimento)
        { }

        #region IAvvenimentoZalvonex Membri di

        public int Disciplina { get; set; }
        public int Manifestazione { get; set; }
        public byte Stato { get; set; }
        public long IdAvvenimento { get; set; }
        public bool IsAttivo { get; set; }
        public bool IsStatusProvider { get; set; }
        public bool IsLive { get; set; }
        public string IdAlias { get; set; }
        public string DataStr { get; set; }

        #region IEquatable<IAvvenimentoZalvonex> e Object Membri di

        /// <summary>
        /// Delegates to Avvenimento, so none of the added properties affects hashing or equality.
        /// </summary>
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        public override bool Equals(Object other)
        {
            return base.Equals(other);
        }

        /// <summary>
        /// Null handling is the same as in the base operator. The comparison goes through
        /// Equals(IAvvenimento), so it checks only the two codes.
        /// </summary>
        public static bool operator ==(AvvenimentoZalvonex valueA, AvvenimentoZalvonex valueB)
        {
            if (ReferenceEquals(valueA, valueB))
            {
                return true;
            }
            if ((object)valueA == null)
            {
                return false;
            }
            return valueA.Equals((IAvvenimento)valueB);
        }

        public static bool operator !=(AvvenimentoZalvonex valueA, AvvenimentoZalvonex valueB)
        {
            return !(valueA == valueB);
        }

        #endregion IEquatable<IAvvenimentoZalvonex> e Object Membri di

        #endregion IAvvenimentoZalvonex Membri di

        #region IEnumerable Membri di

        /// <summary>
        /// Without isLive this matches like the base lookup; with it, every stored bet must be
        /// IScommessaZalvonex, or the foreach cast throws InvalidCastException.
        /// </summary>
        public bool Contains(int codiceScommessa, int? informazioneAggiuntiva = null, bool? isLive = null)
        {
            if (isLive == null)
            {
                return this.scommesse.Any(s => s.Equals(codiceScommessa, informazioneAggiuntiva));
            }
            foreach (IScommessaZalvonex item in this.scommesse)
            {
                // A match needs the bet codes to agree, informazioneAggiuntiva only when it is
                // given, and IsLive to equal isLive. With bets (7, 2, live) and (7, 3, not live),
                // Contains(7, null, false) is true through the second bet.
                if (item != null && item.Equals(codiceScommessa, informazioneAggiuntiva, isLive))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// In the null isLive branch the result is null when the bet found is not a
        /// ScommessaZalvonex.
        /// </summary>
        public IScommessaZalvonex this[int codiceScommessa, int? informazioneAggiuntiva = null, bool? isLive = null]
        {
            get
            {
                if (isLive == null)
                {
                    return this.scommesse.FirstOrDefault(s => s.Equals(codiceScommessa, informazioneAggiuntiva)) as ScommessaZalvonex;
                }
                foreach (IScommessaZalvonex item in this.scommesse)
                {
                    if (item != null && item.Equals(codiceScommessa, informazioneAggiuntiva, isLive))
                    {
                        // Returns the first bet in set order that passes the three-way match. When
                        // several bets match, the one that sorts first is returned.
                        return item;
                    }
                }
                return null;
            }
        }

        #endregion IEnumerable Membri di
    }
}
