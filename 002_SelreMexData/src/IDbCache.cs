/*
 * Contract for a collection of events that can also be searched by the two event codes.
 */
using System.Collections.Generic;

namespace SelreMex.Data
{
    public interface IDbCache :
        ICollection<IAvvenimento>
    {
        bool Contains(int codicePalinsesto, int codiceAvvenimento);

        IAvvenimento this[int codicePalinsesto, int codiceAvvenimento] { get; }
    }
}
