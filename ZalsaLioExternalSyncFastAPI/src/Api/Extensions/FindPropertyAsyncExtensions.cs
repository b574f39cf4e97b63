/*
 * Three overloads find the property linked to a case, an errand or an order. Each asks
 * PropertyFinder about every parent object in list order, passing its item type and id, and
 * returns the first non-null result. The lookups are awaited one after another, so a match stops
 * any further queries.
 */
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Property;
using System;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Extensions;

public static class FindPropertyAsyncExtensions
{
	/// <summary>
	/// Parents after the first match are never queried, so their order decides which property is
	/// returned.
	/// </summary>
	public static async Task<Fi2Property> FindPropertyAsync( this Fi2Case fi2Case, PropertyFinder propertyFinder )
	{
		foreach( Schema.Fi2Case.Fi2CaseParentobject fi2CaseParentobject in fi2Case.Fi2CaseParentobject )
		{
			Fi2Property? fi2Property = await propertyFinder.Find( fi2CaseParentobject.Fi2Item, fi2CaseParentobject.Fi2ParentIds.Fi2Id );
			if( fi2Property != null )
			{
				return fi2Property;
			}
		}

		// Also reached when the parent list is empty, so callers get null even though the return
		// type is declared non-nullable.
		return null;
	}

	public static async Task<Fi2Property> FindPropertyAsync( this Fi2Errand errand, PropertyFinder propertyFinder )
	{
		foreach( Schema.Fi2Errand.Fi2CaseParentobject fi2CaseParentobject in errand.Fi2CaseParentobject )
		{
			Fi2Property? fi2Property = await propertyFinder.Find( fi2CaseParentobject.Fi2Item, fi2CaseParentobject.Fi2ParentIds.Fi2Id );
			if( fi2Property != null )
			{
				return fi2Property;
			}
		}

		return null;
	}

	public static async Task<Fi2Property> FindPropertyAsync( this Fi2Order order, PropertyFinder propertyFinder )
	{
		foreach( Fi2OrderParentobject fi2OrderParentobject in order.Fi2OrderParentobject )
		{
			Fi2Property? fi2Property = await propertyFinder.Find( fi2OrderParentobject.Fi2Item, fi2OrderParentobject.Fi2ParentIds.Fi2Id );
			if( fi2Property != null )
			{
				return fi2Property;
			}
		}

		return null;
	}
}
