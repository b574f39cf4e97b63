namespace ZalsaLio.ExternalSync.Hantverksdata
{
	/// <summary>
	/// Resource types (int_resourcetype) of the Hantverksdata imports; the numbers are Enums.ExternalSyncType's
	/// ImportHantverksdataWorkorder and ImportHantverksdataSalesman.
	/// </summary>
	public enum ESyncRessourceType
	{
		Workorders_Import_Hantverksdata = 313,
		Salesman_Import_Hantverksdata = 318,
	}
}
