/*
 * Base type for items identified by a single byte code, used here as the base of Esito. Equality,
 * hash code, ordering and ToString rest only on Codice, and Descrizione affects none of them.
 * Equals accepts any IEvento implementation, while CompareTo throws on null or on an argument of
 * another type.
 */
using System;

namespace SelreMex.Data
{
    [Serializable()]
    public class Evento : IEvento
    {
        public Evento(byte codice)
        {
            this.Codice = codice;
        }

        #region IEvento Membri di

        public byte Codice { get; }
        public string Descrizione { get; set; }

        #region IEquatable<IEvento> e Object Membri di

        public override int GetHashCode()
        {
            // Consistent with Equals, which compares only Codice.
            return this.Codice.GetHashCode();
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

            // Any IEvento qualifies, so an Evento and an Esito with the same code are equal.
            if (!(other is IEvento))
            {
                return false;
            }

            return this.IsEqual((IEvento)other);
        }

        public bool Equals(IEvento other)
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

        private bool IsEqual(IEvento other)
        {
            return this.Codice == other.Codice;
        }

        /// <summary>
        /// Lets collections match an item by its code without building an instance, as Scommessa's
        /// Contains(byte) and indexer do.
        /// </summary>
        public bool Equals(byte codice)
        {
            return this.Codice == codice;
        }

        #endregion IEquatable<IEvento> e Object Membri di

        #region IComparable/IComparable<IEvento> Membri di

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

            if (!(other is IEvento))
            {
                throw new ArgumentException();
            }

            return this.Compare((IEvento)other);
        }

        public int CompareTo(IEvento other)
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
        /// Orders by code in ascending order: codes 3 and 7 give a negative result, so 3 sorts
        /// first. Byte codes run from 0 to 255, so a set ordered this way holds at most 256
        /// distinct items.
        /// </summary>
        private int Compare(IEvento other)
        {
            return this.Codice.CompareTo(other.Codice);
        }

        #endregion IComparable/IComparable<IEvento> Membri di

        #endregion IEvento Membri di

        public override string ToString()
        {
            return string.Format("{0}",
                this.Codice);
        }

        /// <summary>
        /// Two nulls are equal, and a null left side gives false. A null right side makes
        /// Equals(IEvento) return false.
        /// </summary>
        public static bool operator ==(Evento valueA, Evento valueB)
        {
            if (ReferenceEquals(valueA, valueB))
            {
                return true;
            }
            if ((object)valueA == null)
            {
                return false;
            }
            return valueA.Equals((IEvento)valueB);
        }

        public static bool operator !=(Evento valueA, Evento valueB)
        {
            return !(valueA == valueB);
        }
    }
}
