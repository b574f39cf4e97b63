/*
 * Unit test of ImportedVehicleService.UpdateInspectionDetails using hand-written fakes. Repo
 * supplies the previous inspection date and captures the DTO passed to UpdateInspectedVehicle.
 * Every other repository member throws, so any unexpected call fails the test.
 */
using System;
using System.Collections.Generic;
using Xunit;
using ZalsaLio.Core.Infrastructure.ImportedVehicle;
using ZalsaLio.Core.Services.ImportedVehicle;
using ZalsaLio.Services.ImportedVehicle;

namespace ZalsaLio.Services.Tests;

public class ImportedVehicleServiceTests
{
    // Unchanged inspection date writes nothing; validity before today is a driving ban; more than
    // 30 days between inspection and validity is approved; otherwise a re-inspection is required.
    [Theory]
    [InlineData(true, 100, null)]
    [InlineData(false, -1, "Körförbud")]
    [InlineData(false, 40, "Godkänd")]
    [InlineData(false, 10, "Ombesiktning")]
    public void UpdateInspectionDetails_SetsStatusFromValidity(bool sameDate, int validDays, string status)
    {
        // The previous inspection is 30 days ago; the sameDate case reuses it so the dates match
        // exactly.
        var repo = new Repo { Previous = DateTime.Today.AddDays(-30) };
        // Otherwise inspection is 10 days ago. With validDays 40 validity is 50 days after
        // inspection, giving "Godkänd"; with 10 it is 20 days, giving "Ombesiktning"; with -1 it
        // is yesterday, giving "Körförbud".
        var details = new Details { LastInspectionDate = sameDate ? repo.Previous : DateTime.Today.AddDays(-10), InspectionValidUntil = DateTime.Today.AddDays(validDays) };
        new ImportedVehicleService(repo).UpdateInspectionDetails(new Vehicle(), details, null, null);
        // When nothing is written, Updated stays null and both asserts compare null through the ?.
        // operator.
        Assert.Equal(status, repo.Updated?.InspectionDetails.InspectionStatus);
        // The history event is expected to carry the fake vehicle's Id, 7.
        Assert.Equal(sameDate ? null : (int?)7, repo.Updated?.VehicleHistoryEvent.VehicleId);
    }

    class Vehicle : IImportedVehicleWithOwnerModel { public int Id => 7; public string LicensePlate => "ABC123"; public string Owner => "5561234567"; }

    class Details : IInspectionDetailsModel
    {
        public DateTime LastInspectionDate { get; set; }
        public DateTime InspectionValidUntil { get; set; }
        public string InspectionStatus { get; set; }
        public string Odometer => "1000";
    }

    class Repo : IImportedVehicleRepository
    {
        /// <summary>
        /// Public fields so the test can set the previous date and read the captured DTO directly.
        /// </summary>
        public DateTime Previous;
        public IUpdateInspectedVehicleDto Updated;
        public DateTime GetPreviousInspectionDetails(int vehicleId) => Previous;
        public void UpdateInspectedVehicle(IUpdateInspectedVehicleDto vehicle) => Updated = vehicle;
        public ICompanyDtoResult GetMatchingCompany(string corporateIdentificationNumber) => throw new NotImplementedException();
        public int? GetImportedVehicleIdByLicensePlate(string licensePlate) => throw new NotImplementedException();
        public IEnumerable<ICompanyDtoResult> GetCompaniesWithSyncFlag() => throw new NotImplementedException();
        public IEnumerable<IImportedVehicleWithOwnerDtoResult> GetImportedVehiclesWithOwners() => throw new NotImplementedException();
        public IEnumerable<string> GetManuallyEnteredVehicles(int companyId) => throw new NotImplementedException();
        public IEnumerable<string> GetActiveManuallyEnteredVehicles(int companyId) => throw new NotImplementedException();
        public IEnumerable<string> GetImportedVehicles() => throw new NotImplementedException();
        public void AddVehicleToVehicle(IManualVehicleDto vehicle) => throw new NotImplementedException();
        public void AddManualVehiclesToImport(IEnumerable<string> licensePlates) => throw new NotImplementedException();
        public void AddFreshVehiclesToImport(IEnumerable<string> freshVehicle) => throw new NotImplementedException();
        public void AddVehicleHistoryEvents(IEnumerable<IVehicleHistoryEventDto> events) => throw new NotImplementedException();
        public void UpdateBasicVehicleData(int id, INewImportedVehicleDto vehicle) => throw new NotImplementedException();
        public void UpdateOwnership(IChangeVehicleOwnerDto vehicle) => throw new NotImplementedException();
    }
}
