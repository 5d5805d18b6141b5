using System;

namespace SelreMex.Data.Zalvonex.Db
{
    /// <summary>
    /// Adds nothing to DbCache; it is a separate type for the Zalvonex cache.
    /// </summary>
    [Serializable()]
    public class DbCacheZalvonex : DbCache
    {
        public DbCacheZalvonex()
        { }
    }
}
