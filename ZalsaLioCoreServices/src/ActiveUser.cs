/*
 * Declares one asynchronous method that takes no arguments and yields nothing beyond completing
 * its task.
 */
using System.Threading.Tasks;

namespace ZalsaLio.Core.Services.ActiveUser;

public interface IActiveUserService
{
    Task SendStatistics();
}
