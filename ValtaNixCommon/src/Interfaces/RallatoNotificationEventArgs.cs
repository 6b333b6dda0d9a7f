using System;
using Rallato.Common.Controls;

namespace ValtaNix.Common.Interfaces
{
    /// <summary>
    /// Wrapper around the notification stream
    /// </summary>
    public class RallatoNotificationEventArgs : EventArgs
    {
        public ESubscriptionEvent EventType { get; private set; }
        public object Value { get; private set; }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="type">Type of notification</param>
        /// <param name="value">Value portion of the subscription, this can be res, record, model, etc</param>
        public RallatoNotificationEventArgs(ESubscriptionEvent type, object value)
        {
            EventType = type;
            Value = value;
        }
    }
}
