/*
 * Matches an incoming salesman to an existing row of one company, skipping rows whose int_deleted
 * is set to anything but 0. Find tries the external system and id first. If that finds nothing, it
 * falls back to the employee number among rows that have no external id. It reports the outcome as
 * New, Found, Adopted or Ambiguous, together with the chosen row and any other candidate ids.
 */
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.Salesman;

public class SalesmanExternalMatchResult
{
    public SalesmanExternalMatchKind Kind { get; }
    public ZalsaLio.EntityFramework.Salesman? Salesman { get; }
    public IReadOnlyList<int> OtherIds { get; }

    public SalesmanExternalMatchResult(
        SalesmanExternalMatchKind kind,
        ZalsaLio.EntityFramework.Salesman? salesman = null,
        IReadOnlyList<int>? otherIds = null)
    {
        Kind = kind;
        Salesman = salesman;
        // OtherIds is never null: callers get an empty list when none is passed.
        OtherIds = otherIds ?? [];
    }
}

public static class SalesmanExternalMatch
{
    public static SalesmanExternalMatchResult Find(
        IQueryable<ZalsaLio.EntityFramework.Salesman> salesmen,
        int companyId,
        string? externalSystem,
        string? externalId,
        string? employeeNumber)
    {
        // Without both external keys nothing is looked up, so the record is New even if its
        // employee number would match.
        if (string.IsNullOrWhiteSpace(externalSystem) || string.IsNullOrWhiteSpace(externalId))
            return new SalesmanExternalMatchResult(SalesmanExternalMatchKind.New);

        var active = salesmen.Where(x =>
            x.int_company == companyId && (x.int_deleted == null || x.int_deleted == 0));

        // Tier 1: primary lookup by (external_system, external_id), picks the lowest id.
        var tier1 = active
            .Where(x => x.str_external_system == externalSystem && x.str_external_id == externalId)
            .OrderBy(x => x.id)
            .ToList();

        // Duplicates on the external keys still count as Found: rows 7 and 12 give Salesman 7 and
        // OtherIds [12].
        if (tier1.Count > 0)
        {
            return new SalesmanExternalMatchResult(
                SalesmanExternalMatchKind.Found,
                tier1[0],
                tier1.Skip(1).Select(x => x.id).ToList());
        }

        if (string.IsNullOrWhiteSpace(employeeNumber))
            return new SalesmanExternalMatchResult(SalesmanExternalMatchKind.New);

        // Only the incoming number is trimmed; the stored value must match it exactly.
        var trimmedEmployeeNumber = employeeNumber.Trim();

        // Tier 2: adoption - an existing manual row matching by employee number with no external id.
        var tier2 = active
            .Where(x => x.str_employeenumber == trimmedEmployeeNumber
                && (x.str_external_id == null || x.str_external_id.Trim() == ""))
            .OrderBy(x => x.id)
            .ToList();

        // Two or more manual rows give Ambiguous with no Salesman, and every candidate id, lowest
        // first, goes into OtherIds.
        return tier2.Count switch
        {
            0 => new SalesmanExternalMatchResult(SalesmanExternalMatchKind.New),
            1 => new SalesmanExternalMatchResult(SalesmanExternalMatchKind.Adopted, tier2[0]),
            _ => new SalesmanExternalMatchResult(
                SalesmanExternalMatchKind.Ambiguous,
                otherIds: tier2.Select(x => x.id).ToList())
        };
    }
}
