/*
 * Extends a bet with a live flag fixed at construction and further settings. The live flag joins
 * the two codes in hashing, in equality with other Zalvonex bets, in ordering and in ToString, so
 * a live bet and a non-live bet with the same codes are distinct. Against a plain IScommessa, the
 * overloads that take IScommessa fall back to the base two-code rules. Because Equals(IScommessa)
 * and CompareTo(IScommessa) are overridden, a set of IScommessa, such as an event's bets, applies
 * the three-part key to Zalvonex bets.
 */
using System;

namespace SelreMex.Data.Zalvonex
{
    [Serializable()]
    public class ScommessaZalvonex : Scommessa, IScommessaZalvonex
    {
        public ScommessaZalvonex(int codiceScommessa, int informazioneAggiuntiva, bool isLive)
            : base(codiceScommessa, informazioneAggiuntiva)
        {
            // IsLive is get-only, like both codes, so a bet's ordering key cannot change while it
            // sits in a sorted set.
            this.IsLive = isLive;
        }

        #region IScommessaZalvonex Membri di

        public bool IsLive { get; }
        public byte Stato { get; set; }
        public bool IsAttiva { get; set; }
        public byte MinMultipla { get; set; }
        public byte MaxMultipla { get; set; }
        public int ImportoMax { get; set; }
        public int IdScommessa { get; set; }
        public bool IsStatusProvider { get; set; }
        public bool IsLegature { get; set; }
        public bool IsQuoteProvider { get; set; }
        public byte Priorità { get; set; }

        #region IEquatable<IScommessaZalvonex> e Object Membri di

        /// <summary>
        /// Includes IsLive, so (7, 2, live) and (7, 2, not live) usually hash apart. This matches
        /// Equals between two Zalvonex bets.
        /// </summary>
        public override int GetHashCode()
        {
            return Utils.GetHashCode(this.CodiceScommessa, this.InformazioneAggiuntiva, this.IsLive);
        }

        public override bool Equals(Object other)
        {
            if (other == null)
            {
                return false;
            }
            if (ReferenceEquals(this, other))
            {
                return true;
            }

            // Rejects plain IScommessa objects, so compared as object a Zalvonex bet never equals
            // a plain bet. Equals(IScommessa) below can return true for the same pair.
            if (!(other is IScommessaZalvonex))
            {
                return false;
            }

            return this.IsEqual((IScommessaZalvonex)other);
        }

        /// <summary>
        /// Full three-part match: both codes and the live flag must agree.
        /// </summary>
        public virtual bool Equals(IScommessaZalvonex other)
        {
            if (other == null)
            {
                return false;
            }
            if (ReferenceEquals(this, other))
            {
                return true;
            }

            return this.IsEqual(other);
        }

        /// <summary>
        /// Against a plain IScommessa only the two codes are compared; against a Zalvonex bet the
        /// live flag is compared as well.
        /// </summary>
        public override bool Equals(IScommessa other)
        {
            if (other == null)
            {
                return false;
            }
            if (ReferenceEquals(this, other))
            {
                return true;
            }

            if (other is IScommessaZalvonex)
            {
                return this.IsEqual((IScommessaZalvonex)other);
            }
            else
            {
                return base.IsEqual(other);
            }
        }

        /// <summary>
        /// Passes all three values as non-null, so none of them acts as a wildcard.
        /// </summary>
        protected bool IsEqual(IScommessaZalvonex other)
        {
            return this.Equals(other.CodiceScommessa, other.InformazioneAggiuntiva, other.IsLive);
        }

        /// <summary>
        /// Each null argument drops its check. For a live bet (7, 2), Equals(7), Equals(7, 2) and
        /// Equals(7, null, true) are true, while Equals(7, 2, false) and Equals(7, 3) are false.
        /// </summary>
        public bool Equals(int codiceScommessa, int? informazioneAggiuntiva = null, bool? isLive = null)
        {
            if (this.CodiceScommessa != codiceScommessa)
            {
                return false;
            }
            if (informazioneAggiuntiva != null &&
                this.InformazioneAggiuntiva != informazioneAggiuntiva)
            {
                return false;
            }
            if (isLive == null)
            {
                return true;
            }
            return this.IsLive == isLive;
        }

        #endregion IEquatable<IScommessaZalvonex> e Object Membri di

        #region IComparable/IComparable<IScommessaZalvonex> Membri di

        public override int CompareTo(Object other)
        {
            if (other == null)
            {
                throw new ArgumentNullException();
            }
            if (ReferenceEquals(this, other))
            {
                return 0;
            }

            // Comparing as object with a plain, non-Zalvonex bet throws, unlike
            // CompareTo(IScommessa), which falls back to the base order.
            if (!(other is IScommessaZalvonex))
            {
                throw new ArgumentException();
            }

            return this.Compare((IScommessaZalvonex)other);
        }

        public virtual int CompareTo(IScommessaZalvonex other)
        {
            if (other == null)
            {
                throw new ArgumentNullException();
            }
            if (ReferenceEquals(this, other))
            {
                return 0;
            }

            return this.Compare(other);
        }

        public override int CompareTo(IScommessa other)
        {
            if (other == null)
            {
                throw new ArgumentNullException();
            }
            if (ReferenceEquals(this, other))
            {
                return 0;
            }

            // A Zalvonex argument gets the three-part order. A plain bet gets the base two-code
            // order, so plain bets and Zalvonex bets can be ordered in the same set of IScommessa.
            if (other is IScommessaZalvonex)
            {
                return this.Compare((IScommessaZalvonex)other);
            }
            else
            {
                return base.Compare(other);
            }
        }

        /// <summary>
        /// Bet codes sort in descending order, then InformazioneAggiuntiva in descending order
        /// (ascending in Scommessa), then IsLive with false before true. (7, 2) sorts before (7,
        /// 1), and (7, 2, not live) sorts before (7, 2, live).
        /// </summary>
        protected int Compare(IScommessaZalvonex other)
        {
            if (other.CodiceScommessa < this.CodiceScommessa)
            {
                return -1;
            }
            else if (other.CodiceScommessa > this.CodiceScommessa)
            {
                return 1;
            }
            else if (other.InformazioneAggiuntiva < this.InformazioneAggiuntiva)
            {
                return -1;
            }
            else if (other.InformazioneAggiuntiva > this.InformazioneAggiuntiva)
            {
                return 1;
            }
            else
            {
                return this.IsLive.CompareTo(other.IsLive);
            }
        }

        #endregion IComparable/IComparable<IScommessaZalvonex> Membri di

        public override string ToString()
        {
            // Formats the two codes and then "Live", or an empty last part when the bet is not
            // live: "7-2-Live" or "7-2-".
            return string.Format("{0}-{1}-{2}",
                this.CodiceScommessa,
                this.InformazioneAggiuntiva,
                this.IsLive ? "Live" : "");
        }

        public static bool operator ==(ScommessaZalvonex valueA, ScommessaZalvonex valueB)
        {
            if (ReferenceEquals(valueA, valueB))
            {
                return true;
            }
            if ((object)valueA == null)
            {
                return false;
            }
            // Uses the three-part Equals(IScommessaZalvonex), so the live flag counts. A null
            // right side gives false.
            return valueA.Equals((IScommessaZalvonex)valueB);
        }

        public static bool operator !=(ScommessaZalvonex valueA, ScommessaZalvonex valueB)
        {
            return !(valueA == valueB);
        }

        #endregion IScommessaZalvonex Membri di
    }
}
