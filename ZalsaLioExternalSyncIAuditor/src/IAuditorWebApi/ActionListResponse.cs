/*
 * Newtonsoft.Json models for one page of the inspection platform's action list. ActionListResponse
 * carries the actions together with a next-page token and a total. Each ActionDto wraps a Task,
 * and the Task nests its creator, collaborators, inspection, inspection item, site and status. The
 * import reads the task id, title, description, creation time and site name from these objects;
 * the other fields are only carried along. Each JsonProperty maps a property to its snake_case
 * JSON key.
 */
#nullable enable
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.IAuditor.IAuditorWebApi
{
    /// <summary>
    /// Only a wrapper: every consumer reaches the data through Task, so a response without a task
    /// leaves Task null.
    /// </summary>
    public class ActionDto
    {
        [JsonProperty("task")]
        public Task Task { get; set; }
    }

    public class Collaborator
    {
        [JsonProperty("collaborator_id")]
        public string CollaboratorId { get; set; }

        [JsonProperty("collaborator_type")]
        public string CollaboratorType { get; set; }

        [JsonProperty("assigned_role")]
        public string AssignedRole { get; set; }

        [JsonProperty("user")]
        public User User { get; set; }
    }

    public class Creator
    {
        [JsonProperty("user_id")]
        public string UserId { get; set; }

        [JsonProperty("firstname")]
        public string Firstname { get; set; }

        [JsonProperty("lastname")]
        public string Lastname { get; set; }
    }

    public class Inspection
    {
        [JsonProperty("inspection_id")]
        public string InspectionId { get; set; }

        [JsonProperty("inspection_name")]
        public string InspectionName { get; set; }
    }

    public class InspectionItem
    {
        [JsonProperty("inspection_item_id")]
        public string InspectionItemId { get; set; }

        [JsonProperty("inspection_item_name")]
        public string InspectionItemName { get; set; }

        [JsonProperty("inspection_item_type")]
        public string InspectionItemType { get; set; }

        /// <summary>
        /// Response values have no fixed shape here, so Newtonsoft keeps each element as a raw JSON
        /// token rather than a typed object.
        /// </summary>
        [JsonProperty("inspection_item_response_values")]
        public List<object> InspectionItemResponseValues { get; set; }
    }

    /// <summary>
    /// One page of results; NextPageToken and Total hold the next_page_token and total values sent
    /// with the page, unchecked.
    /// </summary>
    public class ActionListResponse
    {
        [JsonProperty("actions")]
        public List<ActionDto> Actions { get; set; }

        [JsonProperty("next_page_token")]
        public string NextPageToken { get; set; }

        [JsonProperty("total")]
        public int Total { get; set; }
    }

    public class Site
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("region")]
        public string Region { get; set; }

        [JsonProperty("area")]
        public string Area { get; set; }
    }

    /// <summary>
    /// The full status object sits beside the bare StatusId on Task, and each is mapped separately
    /// from the JSON.
    /// </summary>
    public class Status
    {
        [JsonProperty("status_id")]
        public string StatusId { get; set; }

        [JsonProperty("key")]
        public string Key { get; set; }

        [JsonProperty("label")]
        public string Label { get; set; }

        [JsonProperty("display_order")]
        public int DisplayOrder { get; set; }
    }

    /// <summary>
    /// Task ids arrive in hyphenated form; the mapping model strips the hyphens and prefixes
    /// "action_" to build its external reference, and TaskId converts that form back.
    /// </summary>
    public class Task
    {
        [JsonProperty("task_id")]
        public string TaskId { get; set; }

        [JsonProperty("creator")]
        public Creator Creator { get; set; }

        [JsonProperty("title")]
        public string Title { get; set; }

        [JsonProperty("description")]
        public string Description { get; set; }

        /// <summary>
        /// CreatedAt and ModifiedAt are non-nullable, so an absent key leaves DateTime.MinValue and
        /// a JSON null makes deserialization fail, while DueAt and CompletedAt simply become null.
        /// </summary>
        [JsonProperty("created_at")]
        public DateTime CreatedAt { get; set; }

        [JsonProperty("due_at")]
        public DateTime? DueAt { get; set; }

        [JsonProperty("priority_id")]
        public string PriorityId { get; set; }

        [JsonProperty("status_id")]
        public string StatusId { get; set; }

        [JsonProperty("collaborators")]
        public List<Collaborator> Collaborators { get; set; }

        [JsonProperty("template_id")]
        public string TemplateId { get; set; }

        [JsonProperty("inspection")]
        public Inspection Inspection { get; set; }

        [JsonProperty("inspection_item")]
        public InspectionItem InspectionItem { get; set; }

        /// <summary>
        /// AuditorSiteParser parses Name: the text before the last hyphen becomes the working site,
        /// and a numeric tail becomes the project number.
        /// </summary>
        [JsonProperty("site")]
        public Site Site { get; set; }

        [JsonProperty("modified_at")]
        public DateTime ModifiedAt { get; set; }

        [JsonProperty("references")]
        public List<object> References { get; set; }

        [JsonProperty("completed_at")]
        public DateTime? CompletedAt { get; set; }

        [JsonProperty("template_name")]
        public string TemplateName { get; set; }

        [JsonProperty("status")]
        public Status Status { get; set; }

        [JsonProperty("asset_id")]
        public string AssetId { get; set; }

        [JsonProperty("asset")]
        public object Asset { get; set; }

        [JsonProperty("action_label")]
        public List<object> ActionLabel { get; set; }

        [JsonProperty("unique_id")]
        public string UniqueId { get; set; }

        [JsonProperty("type")]
        public string Type { get; set; }
    }

    /// <summary>
    /// Same shape as Creator, but kept as a separate type for the user nested under a collaborator.
    /// </summary>
    public class User
    {
        [JsonProperty("user_id")]
        public string UserId { get; set; }

        [JsonProperty("firstname")]
        public string Firstname { get; set; }

        [JsonProperty("lastname")]
        public string Lastname { get; set; }
    }
}
