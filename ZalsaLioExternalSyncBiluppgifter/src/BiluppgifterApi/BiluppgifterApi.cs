/*
 * Wraps a REST vehicle-data service. Each public method checks its input, builds a relative GET
 * path, and hands it to the inherited GetData together with one shared header authorization;
 * GetData deserializes the response into the requested result type. Failures are logged and never
 * rethrown. On missing input or any exception, most methods return a freshly constructed empty
 * result, but the owner lookup returns null. GetVehicles picks one of two private lookups by the
 * length of the identity number, and both of them cap the number of vehicles with
 * MAX_VEHICLES_RESPONSE.
 */
using System;
using ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses;
using Microsoft.Extensions.Logging;
using Melroro.Tools.RestApi;
using Melroro.Tools.RestApi.AuthorizationTypes;
using Melroro.Tools.RestApi.RequestTypes;
using Melroro.Tools.RestApi.RestAPICallers;

namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi
{
    /// <summary>
    /// The logger and authorization are set in the constructor and never change afterwards, so the
    /// public methods can be called in any order and any number of times.
    /// </summary>
    public class BiluppgifterApi : RestApiCaller, IBiluppgifterApi
    {
        /// <summary>
        /// Passed to the base class constructor; every request path below is written relative to
        /// it, without a leading slash.
        /// </summary>
        static readonly string API_BASE_ENDPOINT = ZalsaLio.Core.Types.OutsideHost.Url("https://api.biluppgifter.se/api/v1/");
        /// <summary>
        /// Paired with the "Bearer" scheme in the constructor and sent with every request made by
        /// this class.
        /// </summary>
        const string API_ACCESS_TOKEN = "YOUR_API_ACCESS_TOKEN";

        /// <summary>
        /// Appended as the limit query parameter on both the company and the person lookups,
        /// producing for example "?limit=100".
        /// </summary>
        const int MAX_VEHICLES_RESPONSE = 100;

        private readonly Melroro.Tools.RestApi.Interfaces.IAuthorization _authorization;

        private readonly ILogger _logger;

        public BiluppgifterApi(ILogger<BiluppgifterApi> logger) : base(API_BASE_ENDPOINT)
        {
            // Built once and reused by every GetRequest in this class rather than created per
            // call.
            _authorization = new HeaderAuthorization("Bearer", API_ACCESS_TOKEN);

            _logger = logger;
        }
        
        /// <summary>
        /// Fetches all technical information about a vehicle
        /// </summary>
        public BiluppgifterApiVehicleDtoResult GetVehicle(string licensePlate)
        {
            // Null or empty input skips the request and falls through to the empty result.
            // Whitespace is not trimmed here, so a plate with surrounding spaces goes into the URL
            // as it is, unlike in GetVehicleWithOwner.
            if (string.IsNullOrEmpty(licensePlate))
            {
                _logger.LogError("Biluppgifter API: Missing parameter (licensePlate).");
            }
            else
            {
                try
                {
                    // No include query is added, so this path requests the service's default
                    // vehicle payload.
                    return GetData<BiluppgifterApiVehicleDtoResult>(new GetRequest($"vehicle/regno/{licensePlate}", _authorization));
                }
                catch (Exception e)
                {
                    // The exception text is copied into the message, and the exception object is
                    // also passed to the logger so its stack trace is kept.
                    string errorMessage = "Biluppgifter API (GetVehicle) returned an error - " + e.Message;
                    _logger.LogError(e, errorMessage);
                }
            }

            // Reached both for missing input and for any caught exception, so the caller gets an
            // object whose Data is null and cannot tell "invalid input" from "request failed"
            // except through the log.
            return new BiluppgifterApiVehicleDtoResult();
        }

        /// <summary>
        /// Fetches all the vehicle information from Biluppgifter
        /// </summary>
        public BiluppgifterApiVehicleBasicDtoResult GetVehicleWithBasic(string licensePlate)
        {
            if (string.IsNullOrEmpty(licensePlate))
            {
                _logger.LogError("Biluppgifter API: Missing parameter (licensePlate).");
            }
            else
            {
                try
                {
                    // Same path as GetVehicle with include=basic added; the error handling and
                    // empty-result fallback are the same.
                    return GetData<BiluppgifterApiVehicleBasicDtoResult>(new GetRequest($"vehicle/regno/{licensePlate}?include=basic", _authorization));
                }
                catch (Exception e)
                {
                    string errorMessage = "Biluppgifter API (GetVehicleWithBasic) returned an error - " + e.Message;
                    _logger.LogError(e, errorMessage);
                }
            }

            return new BiluppgifterApiVehicleBasicDtoResult();
        }

        /// <summary>
        /// Fetches all the vehicle information from Biluppgifter
        /// </summary>
        public BiluppgifterApiVehicleStatusDtoResult GetVehicleWithStatus(string licensePlate)
        {
            if (string.IsNullOrEmpty(licensePlate))
            {
                _logger.LogError("Biluppgifter API: Missing parameter (licensePlate).");
            }
            else
            {
                try
                {
                    // Same path with include=status; input is checked but not trimmed.
                    return GetData<BiluppgifterApiVehicleStatusDtoResult>(new GetRequest($"vehicle/regno/{licensePlate}?include=status", _authorization));
                }
                catch (Exception e)
                {
                    string errorMessage = "Biluppgifter API (GetVehicleWithStatus) returned an error - " + e.Message;
                    _logger.LogError(e, errorMessage);
                }
            }

            return new BiluppgifterApiVehicleStatusDtoResult();
        }

        /// <summary>
        /// Fetches all the vehicle information from Biluppgifter
        /// </summary>
        public BiluppgifterApiVehicleOwnerDtoResult GetVehicleWithOwner(string licensePlate)
        {
            // The null-conditional keeps null input as null, so the check below still catches it.
            // Trimming turns "  ABC123 " into "ABC123", and input made only of spaces counts as
            // missing.
            string licensePlateTrimmed = licensePlate?.Trim();

            if (string.IsNullOrEmpty(licensePlateTrimmed))
            {
                _logger.LogError("Biluppgifter API: Missing parameter (licensePlate).");
            }
            else
            {
                try
                {
                    return GetData<BiluppgifterApiVehicleOwnerDtoResult>(new GetRequest($"vehicle/regno/{licensePlateTrimmed}?include=owner", _authorization));
                }
                catch (Exception e)
                {
                    string errorMessage = "Biluppgifter API (GetVehicleWithOwner) returned an error - " + e.Message;
                    _logger.LogError(e, errorMessage);
                }
            }

            // Unlike the sibling methods, failure and missing input return null here, so callers
            // must null-check the result before using it.
            return null;
        }
        
        /// <summary>
        /// Fetches inspection information about a vehicle
        /// </summary>
        public BiluppgifterApiVehicleInspectionDtoResult GetVehicleWithInspection(string licensePlate)
        {
            if (string.IsNullOrEmpty(licensePlate))
            {
                _logger.LogError("Biluppgifter API: Missing parameter (licensePlate).");
            }
            else
            {
                try
                {
                    // Same path with include=inspection; the failure handling matches GetVehicle.
                    return GetData<BiluppgifterApiVehicleInspectionDtoResult>(new GetRequest($"vehicle/regno/{licensePlate}?include=inspection", _authorization));
                }
                catch (Exception e)
                {
                    string errorMessage = "Biluppgifter API (GetVehicleWithInspection) returned an error - " + e.Message;
                    _logger.LogError(e, errorMessage);
                }
            }

            return new BiluppgifterApiVehicleInspectionDtoResult();
        }
        
        /// <summary>
        /// Fetches all the vehicle information from Biluppgifter
        /// </summary>
        public BiluppgifterApiVehicleTechnicalDtoResult GetVehicleWithTechnical(string licensePlate)
        {
            if (string.IsNullOrEmpty(licensePlate))
            {
                _logger.LogError("Biluppgifter API: Missing parameter (licensePlate).");
            }
            else
            {
                try
                {
                    // Same path with include=technical; the failure handling matches GetVehicle.
                    return GetData<BiluppgifterApiVehicleTechnicalDtoResult>(new GetRequest($"vehicle/regno/{licensePlate}?include=technical", _authorization));
                }
                catch (Exception e)
                {
                    string errorMessage = "Biluppgifter API (GetVehicleWithTechnical) returned an error - " + e.Message;
                    _logger.LogError(e, errorMessage);
                }
            }

            return new BiluppgifterApiVehicleTechnicalDtoResult();
        }

        /// <summary>
        /// Fetches all the vehicles for corporation- or social security number
        /// </summary>
        public BiluppgifterApiCompanyDtoResult GetVehicles(string corporateIdentityNumber)
        {
            // Chosen purely by character count, with no stripping of separators: a 10-character
            // string goes to the company/orgnr path, and any hyphen counts toward the length.
            if (corporateIdentityNumber.Length == 10)
            {
                return GetVehiclesByCorporateIdentityNumber(corporateIdentityNumber);
            }

            // A 12-character string is sent to the person/pnr path, even though the parameter
            // keeps the corporate name.
            if (corporateIdentityNumber.Length == 12)
            {
                return GetVehiclesByPersonalIdentityNumber(corporateIdentityNumber);
            }
            
            // Any other length, for example 11, is logged with the actual length, and no request
            // is made.
            _logger.LogError($"Biluppgifter API: Incorrect parameter length (corporateIdentityNumber). Should be 10 or 12, but was {corporateIdentityNumber.Length}.");
            
            return new BiluppgifterApiCompanyDtoResult();
        }

        /// <summary>
        /// Fetches all the vehicles for corporation
        /// </summary>
        private BiluppgifterApiCompanyDtoResult GetVehiclesByCorporateIdentityNumber(string corporateIdentityNumber)
        {
            try
            {
                // Requests at most MAX_VEHICLES_RESPONSE vehicles; an exception is logged and the
                // method falls through to an empty result.
                return GetData<BiluppgifterApiCompanyDtoResult>(new GetRequest($"company/orgnr/{corporateIdentityNumber}?limit={MAX_VEHICLES_RESPONSE}", _authorization));
            }
            catch (Exception e)
            {
                string errorMessage = "Biluppgifter API (GetVehiclesByCorporateIdentityNumber) returned an error - " + e.Message;
                _logger.LogError(e, errorMessage);
            }

            return new BiluppgifterApiCompanyDtoResult();
        }

        /// <summary>
        /// Fetches all the vehicles for private person
        /// </summary>
        private BiluppgifterApiCompanyDtoResult GetVehiclesByPersonalIdentityNumber(string corporateIdentityNumber)
        {
            try
            {
                // Mirrors the company lookup on the person path with the same limit, and
                // deserializes into the same company result type.
                return GetData<BiluppgifterApiCompanyDtoResult>(new GetRequest($"person/pnr/{corporateIdentityNumber}?limit={MAX_VEHICLES_RESPONSE}", _authorization));
            }
            catch (Exception e)
            {
                string errorMessage = "Biluppgifter API (GetVehiclesByPersonalIdentityNumber) returned an error - " + e.Message;
                _logger.LogError(e, errorMessage);
            }

            return new BiluppgifterApiCompanyDtoResult();
        }
    }

    /// <summary>
    /// Result of GetVehicle; a newly constructed instance has a null Data, which is what the
    /// failure paths hand back.
    /// </summary>
    public class BiluppgifterApiVehicleDtoResult
    {
        /// <summary>
        /// Vehicle data
        /// </summary>
        public endpoint_Vehicle_Data Data { get; set; }
    }
}
