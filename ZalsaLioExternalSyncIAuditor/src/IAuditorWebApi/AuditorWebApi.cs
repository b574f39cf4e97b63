/*
 * Talks to the iauditor tasks REST API, sending the token as a Bearer authorization header on each
 * request. GetActionList posts paged list queries through GetActions and gathers every page into
 * one list. ExportMelroroId and UpdateOrderStatus each send a PUT to a path built from an action
 * id. Failures are rethrown as a plain Exception with the original message, and the original is
 * kept as the inner exception.
 */
using Melroro.Tools.RestApi.AuthorizationTypes;
using Melroro.Tools.RestApi.Exceptions;
using Melroro.Tools.RestApi.Interfaces;
using Melroro.Tools.RestApi.RequestTypes;
using Melroro.Tools.RestApi.RestAPICallers;
using ZalsaLio.ExternalSync.IAuditor.Imports;
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.IAuditor.IAuditorWebApi
{
    public class AuditorWebApi : RestApiCaller, IAuditorApi
    {
        private readonly IAuthorization _authorization;

        public AuditorWebApi(string baseUrl, string token) : base(baseUrl)
        {
            _authorization = new HeaderAuthorization("Bearer", token);
        }

        /// <summary>
        /// Returns the actions that are in progress or to do and were created at or after
        /// fetchFrom. It keeps paging until the reported total is reached or a page comes back empty.
        /// </summary>
        public IEnumerable<ActionDto> GetActionList(DateTime fetchFrom)
        {
            // Converted to UTC before it is serialized into the created_at filter.
            var fromDate = fetchFrom.ToUniversalTime();
            var actions = new List<ActionDto>();
            int total;
            var query = new ActionListQuery();
            query.Offset = 0;
            // Each filter sits in its own single-key dictionary, so it serializes as a separate
            // object in the filters array: status in progress or to do, and created at or after
            // fromDate.
            query.Filters = new List<Dictionary<string, IFilter>>
            {
                new Dictionary<string, IFilter>
                {
                    ["status_id"] = new ValuesFilter
                    {
                        Operator = "IN",
                        Values = new[] { Constants.TaskStatus.IN_PROGRESS, Constants.TaskStatus.TO_DO }
                    }
                },
                new Dictionary<string, IFilter>
                {
                    ["created_at"] = new RangeFilter
                    {
                        From = new DateFilter
                        {
                            Operator = "GTE", Date = fromDate
                        }
                    }
                }
            };

            do
            {
                var result = GetActions("tasks/v1/actions/list", query);
                total = result.Total;
                actions.AddRange(result.Actions);
                // An empty page ends paging even if the reported total has not been reached, so a
                // total that never fills cannot loop forever.
                if (result.Actions.Count == 0)
                {
                    break;
                }
                // The offset advances by the page size; for example, total 250 with pages of 100,
                // 100 and 50 gives offsets 100, 200 and 250, and then the loop stops.
                query.Offset += result.Actions.Count;
            }
            while (query.Offset < total);

            return actions;
        }

        private ActionListResponse GetActions(string endpoint, ActionListQuery data)
        {
            try
            {
                // Serializes the query to JSON, posts it as a string body and deserializes the
                // reply into the page model.
                return Newtonsoft.Json.JsonConvert.DeserializeObject<ActionListResponse>(PostData<string>(new PostStringRequest(endpoint, _authorization, Newtonsoft.Json.JsonConvert.SerializeObject(data))));
            }
            catch (RequestException e)
            {
                throw new Exception(e.Message, e);
            }
            catch (Exception e)
            {
                throw new Exception(e.Message, e);
            }
        }

        public void ExportMelroroId(string externalRef, ActionImportPutObjectModel putObject)
        {
            if (string.IsNullOrEmpty(externalRef))
            {
                // An empty reference sends nothing and raises no error.
                return;
            }
            var task_id = new TaskId(externalRef);
            // The action id is wrapped in TaskId before it goes into the description endpoint
            // path.
            var endpoint = $"tasks/v1/actions/{task_id}/description";
            try
            {
                PutData<string>(new PutObjectRequest(endpoint, _authorization,
                        new UpdateDescriptionModel<string>(putObject.Description)));
            }
            catch (RequestException e)
            {
                throw new Exception(e.Message, e);
            }
            catch (Exception e)
            {
                throw new Exception(e.Message, e);
            }
        }

        public void UpdateOrderStatus(UpdateActionStatusModel updateStatusModel, string actionId)
        {
            // A missing action id or an empty status returns with no request and no error, so the
            // caller cannot tell that the update was dropped.
            if(string.IsNullOrEmpty(actionId))
            {
                return;
            }

            if (string.IsNullOrEmpty(updateStatusModel.Status))
            {
                return;
            }

            var task_id = new TaskId(actionId);
            var endpoint = $"tasks/v1/actions/{task_id}/status";
            try
            {
                PutData<string>(new PutObjectRequest(endpoint, _authorization, updateStatusModel));
            }
            catch (RequestException e)
            {
                throw new Exception(e.Message, e);
            }
            catch (Exception e)
            {
                throw new Exception(e.Message, e);
            }
        }
    }
}
