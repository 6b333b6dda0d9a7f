// Stand-in for the signature-pad device interface of the MELSADEX signature SDK; a signature-pad
// driver DLL implements it and RallatoSharedNondb loads that DLL by this interface.
namespace MELSADEX.MELSADEXTo3rdParty.Interfaces.Signature
{
    public interface IESignatureDevice
    {
    }
}
