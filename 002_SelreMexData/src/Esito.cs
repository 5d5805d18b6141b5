/*
 * An Evento that also carries a Quota. Identity, hashing and ordering are inherited from Evento
 * and use only the byte code, so two outcomes with the same code and different quotas are equal.
 */
using System;

namespace SelreMex.Data
{
    [Serializable()]
    public class Esito : Evento, IEsito
    {
        public Esito(byte codiceEvento)
            : base(codiceEvento)
        { }

        public int Quota { get; set; }

        #region IEquatable<IEsito> e Object Membri di

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        public override bool Equals(Object other)
        {
            return base.Equals(other);
        }

        #endregion IEquatable<IEsito> e Object Membri di

        public override string ToString()
        {
            // Formats as code, then quota: code 1 with Quota 250 gives "1-250".
            return string.Format("{0}-{1}", this.Codice, this.Quota);
        }

        public static bool operator ==(Esito valueA, Esito valueB)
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

        public static bool operator !=(Esito valueA, Esito valueB)
        {
            return !(valueA == valueB);
        }
    }
}
