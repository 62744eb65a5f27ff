/*
 * Asynchronous SignalR calls for testing, updating or closing the app, notification changes and
 * table updates.
 */
using System.Threading.Tasks;

namespace Welvitia.Core.SignalR
{
    public interface IServerHub
    {
        Task TestAsync(string message);
        Task UpdateAppAsync();
        Task CloseAppAsync();
        Task NotificationsAddedAsync();
        Task NotificationsClosedAsync(long id);
        Task TableUpdatedAsync(TableUpdatedEventArgs args);
    }
}
