using System;
using System.ServiceModel;
using System.ServiceModel.Channels;

namespace Rallato.Shared.Nondb
{
    /// <summary>
    /// RallatoTCPDuplexProxy Class
    /// </summary>
    ///
    /// <seealso cref="Proxy"/>
    /// <seealso cref="CloseProxy"/>
    /// <seealso cref="ProxyIsValid"/>
    /// <seealso cref="CreateProxy"/>
    ///
    public class RallatoTCPDuplexProxy<T>
    {
        private DuplexChannelFactory<T> m_ChannelFactory = null;

        private bool m_SuccessfulCreation = false;

        private T m_Proxy = default(T);

        /// <summary>
        /// RallatoTCPDuplexProxy constructor
        /// </summary>
        ///
        /// <param name="server">Server (String)</param>
        /// <param name="port">Port (Int)</param>
        /// <param name="address">Address (String)</param>
        /// <param name="callbackobj">Callback object</param>
        ///
        /// <seealso cref="Proxy"/>
        /// <seealso cref="CloseProxy"/>
        /// <seealso cref="ProxyIsValid"/>
        /// <seealso cref="CreateProxy"/>
        ///
        public RallatoTCPDuplexProxy(string server, int port, string address, object callbackobj)
        {
            try
            {
                NetTcpBinding binding = new NetTcpBinding();
                binding.MaxReceivedMessageSize = 500000;
                binding.MaxBufferSize = 500000;
                binding.MaxBufferPoolSize = 500000;
                binding.Security.Transport.ClientCredentialType = TcpClientCredentialType.Windows;
                binding.Security.Mode = SecurityMode.None;

                m_ChannelFactory = new DuplexChannelFactory<T>(callbackobj, binding, new EndpointAddress("net.tcp://" + server + ':' + port.ToString() + '/' + address));

                m_SuccessfulCreation = true;
            }
            catch
            {
                m_SuccessfulCreation = false;
            }
        }

        /// <summary>
        /// Creates the proxy
        /// </summary>
        ///
        /// <seealso cref="CloseProxy"/>
        ///
        public void CreateProxy()
        {
            try
            {
                if (this.m_Proxy == null && m_SuccessfulCreation == true)
                {
                    m_Proxy = m_ChannelFactory.CreateChannel();
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Property that returns proxy object.
        /// </summary>
        ///
        /// <seealso cref="CloseProxy"/>
        ///
        public T Proxy
        {
            get
            {
                return this.m_Proxy;
            }
        }

        /// <summary>
        /// Closes the proxy object
        /// </summary>
        ///
        /// <seealso cref="Proxy"/>
        ///
        public void CloseProxy()
        {
            if (this.m_Proxy != null)
            {
                IChannel channel = m_Proxy as IChannel;
                try
                {
                    channel.Close();
                }
                catch
                {
                    channel.Abort();
                }
            }

            this.m_Proxy = default(T);
        }

        /// <summary>
        /// Determines if proxy was created successfully
        /// </summary>
        ///
        /// <returns>boolean indicating proxy creation success</returns>
        ///
        /// <seealso cref="CloseProxy"/>
        ///
        public bool ProxyIsValid { get { return m_SuccessfulCreation && m_Proxy != null; } }
    }
}
