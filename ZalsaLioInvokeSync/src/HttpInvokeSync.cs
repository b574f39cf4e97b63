/*
 * Decides whether an external sync config is run over HTTP and, if so, starts the remote sync call
 * in the background, with at most one call in flight per config Id in each instance. TryInvoke
 * filters the config, then under _lock records its Id and starts the task. InvokeSync awaits the
 * remote call, reports any failure to the config service and logs it, then frees the Id under the
 * same lock. A true result means the config is handled here, whether a new call started or one was
 * already running.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using Melroro.ApiClient.Client;
using ZalsaLio.Core.Services.ExternalSyncConfig;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.InvokeSync;

public class HttpInvokeSync
{
	private readonly IValbeTraClient _valbeTraClient;
	private readonly ILogger<HttpInvokeSync> _logger;
	private readonly IExternalSyncConfigService _externalSyncConfigService;
	/// <summary>
	/// Ids of configs whose sync call is still in flight; read and changed only while holding
	/// _lock.
	/// </summary>
	private readonly List<int> _executing;
	private readonly object _lock = new();

	public HttpInvokeSync(IValbeTraClient valbeTraClient, ILogger<HttpInvokeSync> logger, IExternalSyncConfigService externalSyncConfigService)
	{
		_valbeTraClient = valbeTraClient;
		_logger = logger;
		_externalSyncConfigService = externalSyncConfigService;
		_executing = new List<int>();
	}

	/// <summary>
	/// Configs with these resource types always qualify; any other config qualifies only when its
	/// Api is above zero.
	/// </summary>
	private static readonly List<ExternalSyncType> InvokeList = new()
	{
		ExternalSyncType.VatanSoftItem,
		ExternalSyncType.VatanSoftWarehouseEntry,
		ExternalSyncType.VatanSoftCurrentAccount,
		ExternalSyncType.VatanSoftOtherReceiptWaybillInPersonnel,
		ExternalSyncType.VatanSoftOtherReceiptWaybillInWarehouse,
		ExternalSyncType.VatanSoftOtherIssuanceWaybillOutWarehouse,
		ExternalSyncType.VatanSoftOtherIssuanceWaybillOutPersonnel,
		ExternalSyncType.VatanSoftOtherWarehouseLoans,
		ExternalSyncType.VatanSoftBank,
		ExternalSyncType.VatanSoftBankReceipt,
		ExternalSyncType.VatanSoftBankPayment,
		ExternalSyncType.VatanSoftSalesInvoice,
		ExternalSyncType.VatanSoftPurchaseInvoice,
		ExternalSyncType.VatanSoftCash,
		ExternalSyncType.VatanSoftCashReceiptVoucher,
		ExternalSyncType.VatanSoftPaymentVoucher,
		ExternalSyncType.VatanSoftCompensations,
		ExternalSyncType.VatanSoftPromissoryNote,
		ExternalSyncType.VatanSoftCheck,
		ExternalSyncType.VatanSoftExchangeRate
	};

	public bool TryInvoke(ExternalSyncConfig config)
	{
		if (!ShouldInvokeSync(config, out var externalSyncType))
		{
			return false;
		}

		lock (_lock)
		{
			if (_executing.Contains(config.Id))
			{
				// A sync already running for this Id counts as handled, so no second request
				// starts.
				return true;
			}

			_executing.Add(config.Id);

			// The task is not awaited, so TryInvoke returns before the remote call ends; the Id
			// stays listed until InvokeSync's finally block removes it.
			Task.Run(async () => { await InvokeSync(config); }).ConfigureAwait(false);
		}

		return true;
	}

	private async Task InvokeSync(ExternalSyncConfig config)
	{
		try
		{
			var result = await _valbeTraClient.Sync.InvokeSync(config.Id);
			// A failed result becomes an exception and takes the same catch path as a transport
			// error.
			result.ThrowIfFailed();
		}
		catch (Exception ex)
		{
			_externalSyncConfigService.InvokeFailed(config, ex.Message);
			_logger.LogError(ex, "HttpInvokeSync: Error invoking sync {syncId}: {error}", config.Id, ex.Message);
		}
		finally
		{
			lock (_lock)
			{
				_executing.Remove(config.Id);
			}
		}
	}

	private static bool ShouldInvokeSync(ExternalSyncConfig config, out ExternalSyncType externalSyncType)
	{
		// A null ResourceType is treated as 0 before the cast.
		externalSyncType = (ExternalSyncType)(config.ResourceType ?? 0);

		return InvokeList.Contains(externalSyncType) || config.Api > 0;
	}
}
