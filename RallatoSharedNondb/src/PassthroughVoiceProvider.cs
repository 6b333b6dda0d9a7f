using System.Windows.Forms;
using BRIVINO.Interfaces.Voice;

namespace Rallato.Shared.Nondb
{
    public class PassthroughVoiceProvider : IVoiceProvider01
    {
        private IVoiceProvider _vp;
        private bool isVoiceProviderEmpty = true;

        /// <summary>
        /// Loads the VoicePro.API.   Logic to load the provider.
        /// </summary>
        public PassthroughVoiceProvider()
        {
            isVoiceProviderEmpty = false;
            string sExeLoc = RegFuncs.GetAppSettingsString("General", "EXEPATH", ".\\");
            sExeLoc += @"VoicePro\VoicePro.API.dll";
            _vp = VoiceDynLoad.CreateVoiceProviderInstance(sExeLoc);
            if (_vp == null)
            {
                _vp = new PassthroughVoiceProvider(true);
            }
        }

        /// <summary>
        /// Loads the Empty class if true is passed.
        /// </summary>
        /// <param name="CreateEmptyVoiceProvider"></param>
        public PassthroughVoiceProvider(bool CreateEmptyVoiceProvider)
        {
            isVoiceProviderEmpty = CreateEmptyVoiceProvider;
        }

        public void CloseVoice()
        {
            if (!isVoiceProviderEmpty && _vp != null)
            {
                _vp.CloseVoice();
            }
            // Reset the passthrough so it is safe to call these methods when there is no _vp set.  This can occur when the control is
            // shutting down. 
            isVoiceProviderEmpty = true;
            _vp = null;
        }

        public void InitializeVoice(string AppName, System.ComponentModel.ISynchronizeInvoke WindowsForm)
        {
            if (!isVoiceProviderEmpty && _vp != null)
            {
                _vp.InitializeVoice(AppName, WindowsForm);
            }
        }

        public ISendToVoice Voice
        {
            get
            {
                if (!isVoiceProviderEmpty && _vp != null && _vp.Voice != null)
                {
                    return _vp.Voice;
                }
                else
                {
                    return new EmptySendToVoice();
                }
            }
        }

        public bool VoiceIsInitialized()
        {
            if (!isVoiceProviderEmpty && _vp != null)
            {
                return _vp.VoiceIsInitialized();
            }
            return false;
        }

        public bool ActivateWindow(System.IntPtr HWnd)
        {
            if (!isVoiceProviderEmpty && _vp != null)
            {
                return _vp.ActivateWindow(HWnd);
            }
            return false;
        }

        /// Methods added for version 1.2 voice infterface.

        public bool SupportVoiceProInterface01()
        {
            /// if VoiceProvider exist and is 1.2 interface will return true.
            if (!isVoiceProviderEmpty && _vp != null)
            {
                if (_vp is IVoiceProvider01)
                {
                    return (_vp as IVoiceProvider01).SupportVoiceProInterface01();
                }
            }
            return false;
        }

        public string GetVoiceProVersion()
        {
            if (!isVoiceProviderEmpty && _vp != null)
            {
                /// dyn cast and set value from Voice if 1.2.
                if (_vp is IVoiceProvider01)
                {
                    return (_vp as IVoiceProvider01).GetVoiceProVersion();
                }
            }
            return "0.0.0.0";
        }

        public void GetVoiceProVersion(out int nMajor, out int nMinor, out int nSub, out int nBuild)
        {
            /// default to 0.0.0.0
            nMajor = 0;
            nMinor = 0;
            nSub = 0;
            nBuild = 0;

            if (!isVoiceProviderEmpty && _vp != null)
            {
                /// dyn cast and set values from Voice if 1.2.
                if (_vp is IVoiceProvider01)
                {
                    (_vp as IVoiceProvider01).GetVoiceProVersion(out nMajor, out nMinor, out nSub, out nBuild);
                }
            }
        }

    }

    /// <summary>
    /// Sed to create a nonNull Voice provider
    /// </summary>
    public class EmptySendToVoice : ISendToVoice
    {
        /// <summary>
        /// Refreshes the Voice Vocabulary only applicable to VoicePro.  
        /// </summary>
        /// <returns></returns>
        public bool RefreshVocab()
        {
            return false;
        }

        /// <summary>
        /// Starts a Voice Session.
        /// </summary>
        /// <param name="DialogName"></param>
        /// <param name="RetLoc"></param>
        /// <param name="Context"></param>
        /// <param name="SendCmd"></param>
        /// <param name="ArrCommandItems"></param>
        /// <returns></returns>
        public int SendCommand(string DialogName, IReceiveFromVoice RetLoc, string Context, long SendCmd, CommandList ArrCommandItems)
        {
            return (int)HSPVOICEERRORS.HSPVOICE_NOT_INSTALLED;
        }

        /// <summary>
        /// Speaks the text.
        /// </summary>
        /// <param name="text"></param>
        /// <returns></returns>
        public int Speak(string text)
        {
            return (int)HSPVOICEERRORS.HSPVOICE_NOT_INSTALLED;
        }

        /// <summary>
        /// Dictation for a give control.
        /// </summary>
        /// <param name="ctrl"></param>
        /// <param name="endCall"></param>
        public void StartDictationMode(System.Windows.Forms.Control ctrl, EndDictationDelegate endCall)
        {
        }
        public void StartDictationMode(System.Windows.Forms.Control ctrl, EndDictationDelegate endCall, int caretLoc, int selectionLen)
        {
        }

        /// <summary>
        /// Alllows dictation to be done on a control.
        /// </summary>
        /// <param name="ctrl"></param>
        /// <param name="endCall"></param>
        public void StartEditMode(Control ctrl, EndDictationDelegate endCall)
        {
        }
        public void StartEditMode(Control ctrl, EndDictationDelegate endCall, int caretLoc, int selectionLen)
        {
        }
    }
}
