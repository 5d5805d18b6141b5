/*
 * Models a bet keyed by CodiceScommessa and InformazioneAggiuntiva that also holds its outcomes.
 * Hash code, Equals(object), ordering and ToString all use both codes. Equals(int, int?) lets
 * callers leave out InformazioneAggiuntiva and match on the bet code alone. Outcomes sit in a
 * SortedSet, and Contains(byte) and the byte indexer scan it. The equality and comparison members
 * are virtual or protected, which lets ScommessaZalvonex add its live flag to them.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace SelreMex.Data
{
    [Serializable()]
    public class Scommessa : IScommessa
    {
        protected readonly ISet<IEsito> esiti;

        public Scommessa(int codiceScommessa, int informazioneAggiuntiva)
        {
            this.esiti = new SortedSet<IEsito>();

            this.CodiceScommessa = codiceScommessa;
            this.InformazioneAggiuntiva = informazioneAggiuntiva;
        }

        #region IScommessa Membri di

        public int CodiceScommessa { get; }
        public int InformazioneAggiuntiva { get; }
        public string Descrizione { get; set; }

        #region IEquatable<IScommessa> e Object Membri di

        /// <summary>
        /// Uses both codes, which keeps it consistent with Equals(object), where both codes must
        /// match.
        /// </summary>
        public override int GetHashCode()
        {
            return Utils.GetHashCode(this.CodiceScommessa, this.InformazioneAggiuntiva);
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

            if (!(other is IScommessa))
            {
                return false;
            }

            return this.IsEqual((IScommessa)other);
        }

        /// <summary>
        /// Virtual, so ScommessaZalvonex can also compare the live flag when the other bet carries
        /// one.
        /// </summary>
        public virtual bool Equals(IScommessa other)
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
        /// Protected, so ScommessaZalvonex can fall back to the two-code match when the other bet
        /// is a plain IScommessa.
        /// </summary>
        protected bool IsEqual(IScommessa other)
        {
            return this.Equals(other.CodiceScommessa, other.InformazioneAggiuntiva);
        }

        /// <summary>
        /// A null informazioneAggiuntiva acts as a wildcard. For bet (7, 2), Equals(7) and
        /// Equals(7, 2) are true, while Equals(7, 3) and Equals(8) are false.
        /// </summary>
        public bool Equals(int codiceScommessa, int? informazioneAggiuntiva = null)
        {
            if (this.CodiceScommessa != codiceScommessa)
            {
                return false;
            }
            if (informazioneAggiuntiva == null)
            {
                return true;
            }
            return this.InformazioneAggiuntiva == informazioneAggiuntiva;
        }

        #endregion IEquatable<IScommessa> e Object Membri di

        #region IComparable/IComparable<IScommessa> Membri di

        /// <summary>
        /// A null argument throws ArgumentNullException and a non-IScommessa argument throws
        /// ArgumentException, where Equals would return false instead.
        /// </summary>
        public virtual int CompareTo(Object other)
        {
            if (other == null)
            {
                throw new ArgumentNullException();
            }
            if (ReferenceEquals(this, other))
            {
                return 0;
            }

            if (!(other is IScommessa))
            {
                throw new ArgumentException();
            }

            return this.Compare((IScommessa)other);
        }

        public virtual int CompareTo(IScommessa other)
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
        /// Bet codes sort in descending order, then InformazioneAggiuntiva in ascending order. (7,
        /// 2) against (4, 9) gives -1, so (7, 2) comes first. (7, 2) against (7, 5) also gives -1.
        /// </summary>
        protected int Compare(IScommessa other)
        {
            if (other.CodiceScommessa < this.CodiceScommessa)
            {
                return -1;
            }
            else if (other.CodiceScommessa > this.CodiceScommessa)
            {
                return 1;
            }
            else
            {
                return this.InformazioneAggiuntiva.CompareTo(other.InformazioneAggiuntiva);
            }
        }

        #endregion IComparable/IComparable<IScommessa> Membri di

        public override string ToString()
        {
            return string.Format("{0}-{1}",
                this.CodiceScommessa,
                this.InformazioneAggiuntiva);
        }

        /// <summary>
        /// Two nulls are equal, and a null left side gives false. A null right side makes the
        /// virtual Equals(IScommessa) return false.
        /// </summary>
        public static bool operator ==(Scommessa valueA, Scommessa valueB)
        {
            if (ReferenceEquals(valueA, valueB))
            {
                return true;
            }
            if ((object)valueA == null)
            {
                return false;
            }
            return valueA.Equals((IScommessa)valueB);
        }

        public static bool operator !=(Scommessa valueA, Scommessa valueB)
        {
            return !(valueA == valueB);
        }

        #endregion IScommessa Membri di

        #region ICollection<IEsito> Membri di

        public int Count
        {
            get { return this.esiti.Count; }
        }

        public bool IsReadOnly
        {
            get { return this.esiti.IsReadOnly; }
        }

        /// <summary>
        /// Explicit, so a duplicate outcome added through ICollection is dropped without a result.
        /// The public Add reports it as false instead.
        /// </summary>
        void ICollection<IEsito>.Add(IEsito item)
        {
            this.esiti.Add(item);
        }

        public void Clear()
        {
            this.esiti.Clear();
        }

        public bool Contains(IEsito item)
        {
            return this.esiti.Contains(item);
        }

        public void CopyTo(IEsito[] array, int arrayIndex)
        {
            this.esiti.CopyTo(array, arrayIndex);
        }

        public bool Remove(IEsito item)
        {
            return this.esiti.Remove(item);
        }

        #endregion ICollection<IEsito> Membri di

        #region IEnumerable Membri di

        public IEnumerator<IEsito> GetEnumerator()
        {
            return this.esiti.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.esiti.GetEnumerator();
        }

        public bool Add(IEsito item)
        {
            return this.esiti.Add(item);
        }

        /// <summary>
        /// Linear scan that matches on the outcome's byte code. The indexer below returns the first
        /// match in set order, or null if there is none.
        /// </summary>
        public bool Contains(byte codice)
        {
            return this.esiti.Any(s => s.Equals(codice));
        }

        public IEsito this[byte codice]
        {
            get { return this.esiti.FirstOrDefault(s => s.Equals(codice)); }
        }

        #endregion IEnumerable Membri di
    }
}
