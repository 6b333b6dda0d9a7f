/*
 * Contract for a component that lists the ESubscriptionEvent values it takes and receives them
 * through Notify with an untyped object payload. It raises OnPublishNotification to send its own.
 */
using System.Collections.Generic;
using Rallato.Common.Controls;

namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoDockable
    {
        List<ESubscriptionEvent> Subscriptions { get; }
        void Notify(ESubscriptionEvent e, object o);
        event SendNotificationHandler OnPublishNotification;
    }

    public delegate void SendNotificationHandler(object sender, RallatoNotificationEventArgs e);
}
