/*
 * Runs async actions one at a time per string key. Callers sharing a key wait their turn, while
 * different keys run in parallel. Each key gets one SemaphoreSlim, which is never removed from the
 * static dictionary.
 */
using System;
using System.Collections.Concurrent;
using System.Threading;
using System.Threading.Tasks;

namespace ZalsaLio.Infrastructure.ApiClient.Authentication;

public static class ApiAuthenticationLock
{
	static readonly ConcurrentDictionary<string, SemaphoreSlim> _semaphores = new ConcurrentDictionary<string, SemaphoreSlim>(StringComparer.Ordinal);

	public static async Task<T> Run<T>(string key, Func<Task<T>> action, CancellationToken cancellationToken = default)
	{
		if (string.IsNullOrEmpty(key)) throw new ArgumentException("Key cannot be empty", nameof(key));
		if (action is null) throw new ArgumentNullException(nameof(action));

		var semaphore = _semaphores.GetOrAdd(key, _ => new SemaphoreSlim(1, 1));
		// A cancelled wait throws before the action runs and without taking the slot.
		await semaphore.WaitAsync(cancellationToken).ConfigureAwait(false);
		try
		{
			return await action().ConfigureAwait(false);
		}
		finally
		{
			semaphore.Release();
		}
	}
}
