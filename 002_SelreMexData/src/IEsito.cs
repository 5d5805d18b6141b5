/*
 * Contract for an event outcome that adds an integer Quota to IEvento.
 */
namespace SelreMex.Data
{
    public interface IEsito : IEvento
    {
        int Quota { get; set; }
    }
}
