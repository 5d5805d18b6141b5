/*
 * Models an event keyed by two integer codes, CodicePalinsesto and CodiceAvvenimento, that also
 * serves as the collection of its bets. Equality, hash code, ordering and ToString depend only on
 * those two codes, so Descrizione and Data can change without affecting any of them. Bets are kept
 * in a SortedSet, which orders them and rejects duplicates through the bets' own CompareTo. The
 * code-based Contains and indexer scan that set using IScommessa.Equals(int, int?).
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace SelreMex.Data
{
    [Serializable()]
    public class Avvenimento : IAvvenimento
    {
        /// <summary>
        /// Protected, so AvvenimentoZalvonex can run its own live-flag lookups over the same set.
        /// Readonly, so the set is created once per event.
        /// </summary>
        protected readonly ISet<IScommessa> scommesse;

        public Avvenimento(int codicePalinsesto, int codiceAvvenimento)
        {
            // Built without a comparer, the set orders bets through IComparable<IScommessa>. A bet
            // whose CompareTo returns 0 against a stored bet counts as already present.
            this.scommesse = new SortedSet<IScommessa>();

            this.CodicePalinsesto = codicePalinsesto;
            this.CodiceAvvenimento = codiceAvvenimento;
        }

        #region IAvvenimento Membri di

        public int CodicePalinsesto { get; }
        public int CodiceAvvenimento { get; }
        public string Descrizione { get; set; }

        public DateTime Data { get; set; }

        #region IEquatable<IAvvenimento> e Object Membri di

        /// <summary>
        /// Hashes exactly the two codes that Equals compares, which keeps hashing consistent with
        /// equality.
        /// </summary>
        public override int GetHashCode()
        {
            return Utils.GetHashCode(this.CodicePalinsesto, this.CodiceAvvenimento);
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

            if (!(other is IAvvenimento))
            {
                return false;
            }

            return this.IsEqual((IAvvenimento)other);
        }

        public bool Equals(IAvvenimento other)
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

        private bool IsEqual(IAvvenimento other)
        {
            return this.Equals(other.CodicePalinsesto, other.CodiceAvvenimento);
        }

        /// <summary>
        /// Both codes must match exactly: event (10, 3) equals (10, 3) but not (10, 4).
        /// </summary>
        public bool Equals(int codicePalinsesto, int codiceAvvenimento)
        {
            return this.CodicePalinsesto == codicePalinsesto &&
                   this.CodiceAvvenimento == codiceAvvenimento;
        }

        #endregion IEquatable<IAvvenimento> e Object Membri di

        #region IComparable/IComparable<IAvvenimento> Membri di

        /// <summary>
        /// A null argument throws ArgumentNullException and a non-IAvvenimento argument throws
        /// ArgumentException, where Equals would return false instead.
        /// </summary>
        public int CompareTo(Object other)
        {
            if (other == null)
            {
                throw new ArgumentNullException();
            }
            if (ReferenceEquals(this, other))
            {
                return 0;
            }

            if (!(other is IAvvenimento))
            {
                throw new ArgumentException();
            }

            return this.Compare((IAvvenimento)other);
        }

        public int CompareTo(IAvvenimento other)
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

        /// <summary>
        /// Palinsesto codes sort in descending order, and avvenimento codes sort in ascending order
        /// within one palinsesto. With this = (5, 1) and other = (3, 9), the result is -1, so (5,
        /// 1) comes first. (5, 1) against (5, 2) also gives -1.
        /// </summary>
        private int Compare(IAvvenimento other)
        {
            if (other.CodicePalinsesto < this.CodicePalinsesto)
            {
                return -1;
            }
            else if (other.CodicePalinsesto > this.CodicePalinsesto)
            {
                return 1;
            }
            else
            {
                return this.CodiceAvvenimento.CompareTo(other.CodiceAvvenimento);
            }
        }

        #endregion IComparable/IComparable<IAvvenimento> Membri di

        public override string ToString()
        {
            return string.Format("{0}-{1}",
                this.CodicePalinsesto,
                this.CodiceAvvenimento);
        }

        /// <summary>
        /// Two nulls are equal through ReferenceEquals, and a null left side gives false. A null
        /// right side reaches Equals(IAvvenimento), which returns false.
        /// </summary>
        public static bool operator ==(Avvenimento valueA, Avvenimento valueB)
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

        public static bool operator !=(Avvenimento valueA, Avvenimento valueB)
        {
            return !(valueA == valueB);
        }

        #endregion IAvvenimento Membri di

        #region ICollection<IScommessa> Membri di

        public int Count
        {
            get { return this.scommesse.Count; }
        }

        public bool IsReadOnly
        {
            get { return this.scommesse.IsReadOnly; }
        }

        /// <summary>
        /// Explicit, so callers normally see the bool-returning Add below. Through ICollection, a
        /// duplicate bet is dropped with no signal.
        /// </summary>
        void ICollection<IScommessa>.Add(IScommessa item)
        {
            this.scommesse.Add(item);
        }

        public void Clear()
        {
            this.scommesse.Clear();
        }

        public bool Contains(IScommessa item)
        {
            return this.scommesse.Contains(item);
        }

        public void CopyTo(IScommessa[] array, int arrayIndex)
        {
            this.scommesse.CopyTo(array, arrayIndex);
        }

        public bool Remove(IScommessa item)
        {
            return this.scommesse.Remove(item);
        }

        #endregion ICollection<IScommessa> Membri di

        #region IEnumerable Membri di

        public IEnumerator<IScommessa> GetEnumerator()
        {
            return this.scommesse.GetEnumerator();
        }

        System.Collections.IEnumerator IEnumerable.GetEnumerator()
        {
            return this.scommesse.GetEnumerator();
        }

        public bool Add(IScommessa item)
        {
            return this.scommesse.Add(item);
        }

        /// <summary>
        /// Linear scan over the bets. When informazioneAggiuntiva is null, a Scommessa matches on
        /// its bet code alone, so Contains(7) is true when bet (7, 2) is stored.
        /// </summary>
        public bool Contains(int codiceScommessa, int? informazioneAggiuntiva = null)
        {
            return this.scommesse.Any(s => s.Equals(codiceScommessa, informazioneAggiuntiva));
        }

        /// <summary>
        /// Returns the first match in set order, or null if there is none. If several bets share
        /// the code and informazioneAggiuntiva is omitted, the one that sorts first is returned.
        /// </summary>
        public IScommessa this[int codiceScommessa, int? informazioneAggiuntiva = null]
        {
            get { return this.scommesse.FirstOrDefault(s => s.Equals(codiceScommessa, informazioneAggiuntiva)); }
        }

        #endregion IEnumerable Membri di
    }
}
