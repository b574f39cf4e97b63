/*
 * Holds one service request as GetData fills it from a listing page, with nested classes for its
 * parts: description and submitter, creation, property, assignee, completion and address. Members
 * typed object are left untyped, so code using them must inspect their run-time type.
 */
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.GetServiceRequest
{
    public class ServiceRequest
    {
        public string? Uuid { get; set; }
        public string? Reference { get; set; }
        public ServiceRequestInformation? Information { get; set; }
        public ServiceRequestCreated? Created { get; set; }
        public ServiceRequestProperty? Property { get; set; }
        public object Task { get; set; }
        public ServiceRequestAssignedToUser? AssignedToUser { get; set; }
        /// <summary>
        /// Not nullable, so a request without this value reads as default(DateTime) rather than
        /// null.
        /// </summary>
        public DateTime ModifiedDatetime { get; set; }
        public int? CommentsCount { get; set; }
        public ServiceRequestCompleted? Completed { get; set; }
        public ServiceRequestAddress? Address { get; set; }

        public class ServiceRequestSubmitter
        {
            public string? Name { get; set; }
            public string? Email { get; set; }
            public string? Telephone { get; set; }
        }

        public class ServiceRequestInformation
        {
            public string? Description { get; set; }
            public string? Status { get; set; }
            public object? Priority { get; set; }
            public ServiceRequestSubmitter? Submitter { get; set; }
            public List<object> Attachments { get; set; }
        }

        /// <summary>
        /// Used by both Created and Completed, while the assignee has its own class with the same
        /// two members.
        /// </summary>
        public class ServiceRequestUser
        {
            public string? Uuid { get; set; }
            public string? Name { get; set; }
        }

        public class ServiceRequestCreated
        {
            public DateTime Datetime { get; set; }
            public object? Source { get; set; }
            public ServiceRequestUser? User { get; set; }
        }

        public class ServiceRequestProperty
        {
            public string? Name { get; set; }
            public string? Address { get; set; }
            public string? Uuid { get; set; }
        }

        public class ServiceRequestAssignedToUser
        {
            public string? Uuid { get; set; }
            public string? Name { get; set; }
        }

        /// <summary>
        /// MinutesTaken is nullable here, matching the update body, which sends minutes_taken only
        /// when a value exists.
        /// </summary>
        public class ServiceRequestCompleted
        {
            public DateTime Datetime { get; set; }
            public object MaterialsUsed { get; set; }
            public int? MinutesTaken { get; set; }
            public string? Message { get; set; }
            public ServiceRequestUser? User { get; set; }
        }

        public class ServiceRequestAddress
        {
            public string Name { get; set; }
        }
    }
}
