/*
 * Contract for an event with extra settings whose bet lookups take an optional live-flag argument.
 */
namespace SelreMex.Data.Zalvonex
{
    public interface IAvvenimentoZalvonex :
        IAvvenimento
    {
        int Disciplina { get; set; }
        int Manifestazione { get; set; }
        byte Stato { get; set; }
        long IdAvvenimento { get; set; }
        bool IsAttivo { get; set; }
        bool IsStatusProvider { get; set; }
        bool IsLive { get; set; }
        string IdAlias { get; set; }
        string DataStr { get; set; }

        bool Contains(int codiceScommessa, int? informazioneAggiuntiva = null, bool? isLive = null);

        IScommessaZalvonex this[int codiceScommessa, int? informazioneAggiuntiva = null, bool? isLive = null] { get; }
    }
}
