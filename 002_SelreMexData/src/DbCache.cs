/*
 * Holds the cached events as a sorted set of IAvvenimento and exposes it as a collection. Order
 * and duplicate detection come from each event's CompareTo, so two events with the same pair of
 * codes cannot both be stored. Lookup by codes scans the set with IAvvenimento.Equals(int, int).
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace SelreMex.Data
{
    [Serializable()]
    public class DbCache : IDbCache
    {
        protected readonly ISet<IAvvenimento> avvenimenti;

        public DbCache()
        {
            this.avvenimenti = new SortedSet<IAvvenimento>();
        }

        #region ICollection<IAvvenimento> Membri di

        public int Count
        {
            get { return this.avvenimenti.Count; }
        }

        public bool IsReadOnly
        {
            get { return this.avvenimenti.IsReadOnly; }
        }

        /// <summary>
        /// Explicit, so a duplicate event added through ICollection is ignored without a result.
        /// The public Add returns false for it instead.
        /// </summary>
        void ICollection<IAvvenimento>.Add(IAvvenimento item)
        {
            this.avvenimenti.Add(item);
        }

        public void Clear()
        {
            this.avvenimenti.Clear();
        }

        public bool Contains(IAvvenimento item)
        {
            return this.avvenimenti.Contains(item);
        }

        public void CopyTo(IAvvenimento[] array, int arrayIndex)
        {
            this.avvenimenti.CopyTo(array, arrayIndex);
        }

        public bool Remove(IAvvenimento item)
        {
            return this.avvenimenti.Remove(item);
        }

        #endregion ICollection<IAvvenimento> Membri di

        #region IEnumerable Membri di

        public IEnumerator<IAvvenimento> GetEnumerator()
        {
            return this.avvenimenti.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.avvenimenti.GetEnumerator();
        }

        public bool Add(IAvvenimento item)
        {
            return this.avvenimenti.Add(item);
        }

        /// <summary>
        /// Linear scan over all events rather than a set search. The indexer below uses the same
        /// match and returns null when no event has both codes.
        /// </summary>
        public bool Contains(int codicePalinsesto, int codiceAvvenimento)
        {
            return this.avvenimenti.Any(a => a.Equals(codicePalinsesto, codiceAvvenimento));
        }

        public IAvvenimento this[int codicePalinsesto, int codiceAvvenimento]
        {
            get { return this.avvenimenti.FirstOrDefault(a => a.Equals(codicePalinsesto, codiceAvvenimento)); }
        }

        #endregion IEnumerable Membri di
    }
}
