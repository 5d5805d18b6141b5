/*
 * Contract for an outcome that adds a byte Stato to IEsito.
 */
namespace SelreMex.Data.Zalvonex
{
    public interface IEsitoZalvonex :
        IEsito
    {
        byte Stato { get; set; }
    }
}
