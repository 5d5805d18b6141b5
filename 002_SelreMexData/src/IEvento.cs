/*
 * Contract for an item identified by a byte code, comparable and matchable by that code.
 */
using System;

namespace SelreMex.Data
{
    public interface IEvento :
        IEquatable<IEvento>,
        IComparable<IEvento>
    {
        byte Codice { get; }

        string Descrizione { get; set; }

        bool Equals(byte codice);
    }
}
