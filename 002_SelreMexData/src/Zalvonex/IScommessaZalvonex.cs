/*
 * Contract for a bet with a read-only live flag, further settings, and a three-argument Equals
 * that can also take the live flag into account.
 */
namespace SelreMex.Data.Zalvonex
{
    public interface IScommessaZalvonex :
        IScommessa
    {
        bool IsLive { get; }
        byte Stato { get; set; }
        bool IsAttiva { get; set; }
        byte MinMultipla { get; set; }
        byte MaxMultipla { get; set; }
        int ImportoMax { get; set; }
        int IdScommessa { get; set; }
        bool IsStatusProvider { get; set; }
        bool IsLegature { get; set; }
        bool IsQuoteProvider { get; set; }
        byte Priorità { get; set; }

        bool Equals(int codiceScommessa, int? informazioneAggiuntiva = null, bool? isLive = null);
    }
}
