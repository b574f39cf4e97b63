/*
 * Wraps the remote errand REST API, and every request carries the API key header. Errands are
 * fetched by update time and filtered by phase, and documents and their file bytes are read by id.
 * Errand values are changed by a read-modify-write that first creates a default value when none
 * exists, so SetErrandValue depends on GetErrandValue returning an object. CompleteErrand posts an
 * empty body to run a phase flow.
 */
using Melroro.Tools.RestApi.AuthorizationTypes;
using Melroro.Tools.RestApi.Interfaces;
using Melroro.Tools.RestApi.RequestTypes;
using Melroro.Tools.RestApi.RestAPICallers;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Pythagoras.Api
{
    public interface IPythagorasApi
    {
        IEnumerable<ErrandDataInfo> Errands(DateTime date);
        IEnumerable<ErrandDocument> ErrandDocuments(int errandId);
        byte[] DocumentFile(int documentFileId);
        ErrandValueTypeValue GetErrandValue(int errandId, int valueId);
        ErrandValueTypeValue SetErrandValue(int errandId, int valueTypeId, string value);
        void CompleteErrand(int errandId, int completePhaseId);
    }

    public class PythagorasApi : RestApiCaller, IPythagorasApi
    {
        private readonly IAuthorization _authorization;

        public PythagorasApi(string apiKey, string baseUrl)
            : base(baseUrl)
        {
            // The key is sent in a header named api_key on each request built below.
            _authorization = new CustomHeaderAuthorization("api_key", apiKey);
        }

        public IEnumerable<ErrandDataInfo> Errands(DateTime date)
        {
            // Gives seconds since 1970 in UTC. The query appends 000 to turn them into
            // milliseconds, so 90 seconds is sent as 90000.
            var ts = UnixTimestamp.Convert(date.ToUniversalTime());

            // The encoded query is pN[]=GT:updated with pV[] set to the timestamp, asking for
            // errands updated after the given time.
            var errands = GetData<ErrandDataInfo[]>(new GetRequest($"errand/datainfo?includeValueMap=true&pN%5B%5D=GT%3Aupdated&pV%5B%5D={ts}000", _authorization));

            // Only errands whose PhaseName equals this exact string, compared case-sensitively,
            // are returned.
            return errands.Where(x => x.PhaseName == "Pågående");
        }

        public IEnumerable<ErrandDocument> ErrandDocuments(int errandId)
        {
            return GetData<ErrandDocument[]>(new GetRequest($"errand/{errandId}/erranddocument", _authorization)).ToList();
        }

        public byte[] DocumentFile(int documentFileId)
        {
            return DownloadFile(new DownloadFileRequest($"documentfile/{documentFileId}/data", _authorization));
        }

        private ErrandValueTypeValue UpdateErrandValue(int errandId, int valueId, ErrandValueTypeValue value)
        {
            return PutData<ErrandValueTypeValue>(new PutObjectRequest($"errand/{errandId}/valuetype/{valueId}/value", _authorization, value));
        }

        public ErrandValueTypeValue GetErrandValue(int errandId, int valueId)
        {
            // When the GET yields null, the value is created on the newdefault endpoint and that
            // response is returned instead.
            return GetData<ErrandValueTypeValue>(new GetRequest($"errand/{errandId}/valuetype/{valueId}/value", _authorization)) ??
                PutData<ErrandValueTypeValue>(new PutErrandValueTypeValueRequest($"errand/{errandId}/valuetype/{valueId}/value/newdefault", _authorization));
        }

        public ErrandValueTypeValue SetErrandValue(int errandId, int valueTypeId, string value)
        {
            var errandValue = GetErrandValue(errandId, valueTypeId);
            errandValue.value = value;
            errandValue.searchableValue = value;
            return UpdateErrandValue(errandId, valueTypeId, errandValue);
        }

        public void CompleteErrand(int errandId, int completePhaseId)
        {
            // Pythagoras Expects an empty string in body 
            PostData<string>(new PostStringRequest($"/errand/{errandId}/errandtypephasetypeflow/{completePhaseId}/execute", _authorization, string.Empty));
        }

        private class UnixTimestamp
        {
            public static int Convert(DateTime fetchFrom)
            {
                var diff = fetchFrom - new DateTime(1970, 1, 1);
                // Clamps times beyond the int range of seconds so the cast cannot overflow; times
                // before 1970 give negative values.
                if (diff.TotalSeconds > int.MaxValue) return int.MaxValue;

                return (int)diff.TotalSeconds;
            }
        }
    }
}
