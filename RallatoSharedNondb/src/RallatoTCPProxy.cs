using System;
using System.ServiceModel;
using System.ServiceModel.Channels;

namespace Rallato.Shared.Nondb
{
    /// <summary>
    /// RallatoTCPProxy Class
    /// </summary>
    ///
    /// <seealso cref="Proxy"/>
    /// <seealso cref="CloseProxy"/>
    /// <seealso cref="ProxyIsValid"/>
    /// <seealso cref="CreateProxy"/>
    ///
    public class RallatoTCPProxy<T>
    {
        private ChannelFactory<T> m_ChannelFactory = null;

        private bool m_SuccessfulCreation = false;

        private T m_Proxy = default(T);

        /// <summary>
        /// RallatoTCPProxy constructor
        /// </summary>
        ///
        /// <param name="server">Server (String)</param>
        /// <param name="port">Port (Int)</param>
        /// <param name="address">Address (String)</param>
        ///
        /// <seealso cref="Proxy"/>
        /// <seealso cref="CloseProxy"/>
        /// <seealso cref="ProxyIsValid"/>
        /// <seealso cref="CreateProxy"/>
        ///
        public RallatoTCPProxy(string server, int port, string address)
        {
            try
            {
                NetTcpBinding binding = new NetTcpBinding();
                binding.MaxReceivedMessageSize = 500000;
                binding.MaxBufferSize = 500000;
                binding.MaxBufferPoolSize = 500000;
                binding.Security.Transport.ClientCredentialType = TcpClientCredentialType.Windows;
                binding.Security.Mode = SecurityMode.None;

                m_ChannelFactory = new ChannelFactory<T>(binding, new EndpointAddress("net.tcp://" + server + ':' + port.ToString() + '/' + address));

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
