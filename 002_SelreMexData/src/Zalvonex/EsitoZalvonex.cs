/*
 * Adds a byte Stato to Esito without changing identity. Equality, hashing and the == operator
 * still compare only the byte code, so outcomes that differ only in Stato or Quota are equal.
 */
using System;

namespace SelreMex.Data.Zalvonex
{
    [Serializable()]
    public class EsitoZalvonex : Esito, IEsitoZalvonex
    {
        public EsitoZalvonex(byte codice)
            : base(codice)
        { }

        public byte Stato { get; set; }

        #region IEsitoZalvonex Membri di

        #region IEquatable<IEsitoZalvonex> e Object Membri di

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        public override bool Equals(Object other)
        {
            return base.Equals(other);
        }

        public static bool operator ==(EsitoZalvonex valueA, EsitoZalvonex valueB)
        {
            if (ReferenceEquals(valueA, valueB))
            {
                return true;
            }
            if ((object)valueA == null)
            {
                return false;
            }
            // A null right side reaches Equals(IEvento), which returns false. Two nulls were
            // already found equal above.
            return valueA.Equals((IEvento)valueB);
        }

        public static bool operator !=(EsitoZalvonex valueA, EsitoZalvonex valueB)
        {
            return !(valueA == valueB);
        }

        #endregion IEquatable<IEsitoZalvonex> e Object Membri di

        #endregion IEsitoZalvonex Membri di
    }
}
