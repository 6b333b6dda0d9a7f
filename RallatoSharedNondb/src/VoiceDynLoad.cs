using BRIVINO.Interfaces.Voice;
using System;


namespace Rallato.Shared.Nondb
{
    //-----------------------------------
    //  Description: This class holds the object reference for the Voice provider.
    //					The provider is passed on to VoiceDynLoad.vp as a result of an
    //					InjectVoiceProvider() call, or if none was injected an empty
    //					PassthroughVoiceProvider object is returned for VoiceDynLoad.vp.
    #region VoiceDynLoad
    public class VoiceDynLoad
    {
        private static IVoiceProvider01 _vp;

        private VoiceDynLoad()
        {
        }

        internal static bool MyInterfaceFilter(Type typeObj, Object criteriaObj)
        {
            if (typeObj.ToString() == criteriaObj.ToString()) return true;
            else return false;
        }

        /// <summary>
        /// to Create an instance of the Voice Provider class....
        /// required for Voice Initialization
        /// </summary>
        public static IVoiceProvider CreateVoiceProviderInstance(string assemblyFileName)
        {
            try
            {
                IVoiceProvider provider = (IVoiceProvider01)InstanceCreator.CreateObjectInstance(
                                                                    typeof(IVoiceProvider01).ToString(),
                                                                    assemblyFileName,
                                                                    new object[] { });

                if (provider != null)
                    return provider;                                                                    // return if success

                System.Console.WriteLine("Error creating instance of IVoiceProvider01.");

                provider = (IVoiceProvider)InstanceCreator.CreateObjectInstance(
                                                                    typeof(IVoiceProvider).ToString(),
                                                                    assemblyFileName,
                                                                    new object[] { });

                if (provider != null)
                    return provider;                                                                    // return if success

                System.Console.WriteLine("Error creating instance of IVoiceProvider.");
            }
            catch (Exception e)
            {
                throw new Exception("Unable to create instance of IVoiceProvider in CreateVoiceProviderInstance() :" + e.Message);
            }

            return null;
        }

        /// <summary>
        /// to Check if the registry settings are valid and consistent for VoicePro
        /// </summary>
        ///

        public static bool IsVoiceRegistrySet()
        {
            bool bVoice = false;

            uint uVoiceVersion = RegFuncs.GetAppSettingsInt("Voice", "Version", 0);
            if ((uVoiceVersion >= 5000) && (uVoiceVersion < 7000))
            {
                bVoice = true;
            }

            return bVoice;
        }

        /// <summary>
        /// Returns the injected voice provider, or an empty
        /// PassthroughVoiceProvider if none was injected.
        /// </summary>
        public static IVoiceProvider01 vp
        {
            get
            {
                if (_vp == null)
                {
                    _vp = new PassthroughVoiceProvider(true);
                }

                return _vp;
            }
        }

        /// <summary>
        /// to Check if tooth digit recognition is turned on in the application settings
        /// ("General", "ToothDigitRecognition" set to 1).
        /// </summary>
        public static bool UsingToothDigitRecognition()
        {
            return (RegFuncs.GetAppSettingsInt("General", "ToothDigitRecognition", 0) == 1);
        }

        public static void InjectVoiceProvider(IVoiceProvider01 vp)
        {
            _vp = vp;
        }

        #endregion VoiceDynLoad
    }
}
