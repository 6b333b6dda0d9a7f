// Stand-in for the voice SDK interfaces (BRIVINO.Interfaces.Voice) that a voice-recognition provider
// DLL such as VoicePro.API.dll implements and RallatoSharedNondb loads by interface.
// Only the members RallatoSharedNondb calls or implements.
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace BRIVINO.Interfaces.Voice
{
    public interface IVoiceProvider
    {
        void CloseVoice();
        void InitializeVoice(string AppName, ISynchronizeInvoke WindowsForm);
        ISendToVoice Voice { get; }
        bool VoiceIsInitialized();
        bool ActivateWindow(IntPtr HWnd);
    }

    public interface IVoiceProvider01 : IVoiceProvider
    {
        bool SupportVoiceProInterface01();
        string GetVoiceProVersion();
        void GetVoiceProVersion(out int nMajor, out int nMinor, out int nSub, out int nBuild);
    }

    public interface ISendToVoice
    {
        bool RefreshVocab();
        int SendCommand(string DialogName, IReceiveFromVoice RetLoc, string Context, long SendCmd, CommandList ArrCommandItems);
        int Speak(string text);
        void StartDictationMode(Control ctrl, EndDictationDelegate endCall);
        void StartDictationMode(Control ctrl, EndDictationDelegate endCall, int caretLoc, int selectionLen);
        void StartEditMode(Control ctrl, EndDictationDelegate endCall);
        void StartEditMode(Control ctrl, EndDictationDelegate endCall, int caretLoc, int selectionLen);
    }

    public interface IReceiveFromVoice
    {
    }

    public class CommandList : System.Collections.ArrayList
    {
    }

    public delegate void EndDictationDelegate();

    public enum HSPVOICEERRORS
    {
        HSPVOICE_NOT_INSTALLED = -1
    }
}
