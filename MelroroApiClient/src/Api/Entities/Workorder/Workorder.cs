/*
 * Maps workorder operations onto REST paths of the shared ValbeTraClient. File download and the
 * folder listing go through Get, and list queries are built as a NameValueCollection. Import and
 * comment commands are sent as typed bodies, and uploads are sent as multipart form content whose
 * parts all use the field name "files". Each method only assembles a URL and content, then returns
 * the client's result directly. Workorder ids and paths from callers are placed into the URL as
 * given.
 */
using Microsoft.Extensions.Logging;
using Melroro.ApiClient.Api.Entities.Workorder.Commands.AddComment;
using Melroro.ApiClient.Api.Entities.Workorder.Commands.Import;
using Melroro.ApiClient.Client;
using Melroro.ApiClient.Model;
using Melroro.ApiClient.Responses;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Net.Http;
using System.Threading.Tasks;

namespace Melroro.ApiClient.Api.Entities.Workorder;

internal class Workorder : IWorkorderEndpoints
{
    private readonly ValbeTraClient _valbeTraClient;
    private readonly ILogger _logger;

    internal Workorder(ValbeTraClient valbeTraClient, ILogger logger)
    {
        _valbeTraClient = valbeTraClient;
        _logger = logger;
    }

    public async Task<byte[]> GetFile(int workorderId, string path, int width = 0, int height = 0)
    {
        var url = $@"/v1/workorder/{workorderId}/files";
        // A blank or whitespace path means the file root, e.g. workorder 7 gives
        // "/v1/workorder/7/files", while "a/b.jpg" gives "/v1/workorder/7/files/a/b.jpg".
        if (!string.IsNullOrWhiteSpace(path))
        {
            url += "/" + path;
        }

        return await _valbeTraClient.GetFile(url);
    }

    public async Task<ApiResponse<FolderResponse>> GetFolderStructure(int workorderId, string path)
    {
        var url = $@"/v1/workorder/{workorderId}/files/query/folder-structure";
        if (!string.IsNullOrWhiteSpace(path))
        {
            // Here the path goes into the query instead of the route, e.g. "docs" gives
            // ".../folder-structure?path=docs". A blank path sends no query at all.
            url += "?path=" + path;
        }

        return await _valbeTraClient.Get<FolderResponse>(url);
    }

    public async Task<ApiResponse<ImportWorkorderResponse>> Import(ImportWorkorderCommand command)
    {
        return await _valbeTraClient.Post<ImportWorkorderResponse, ImportWorkorderCommand>("/v1/workorder/commands/import", command);
    }

    public async Task<ApiResponse<CommentResponse>> CommentsAdd(int workorderId, CommentsAddCommand command)
    {
        return await _valbeTraClient.Post<CommentResponse, CommentsAddCommand>($@"/v1/workorder/{workorderId}/comments", command);
    }
    
    public async Task<ApiResponse<CommentResponse>> CommentsAddIfNotExists(int workorderId, CommentsAddCommand command)
    {
        // Same URL and body as CommentsAdd; only the verb differs, Put instead of Post.
        return await _valbeTraClient.Put<CommentResponse, CommentsAddCommand>($@"/v1/workorder/{workorderId}/comments", command);
    }

    public async Task<ApiResponse<ListResponse<WorkorderResponse>>> List(int page = 1, int rows = 100, string search = null,
        string filter = null, string orderBy = null, string select = null)
    {
        // page and rows are always sent. The four text options are added only when non-blank,
        // under $-prefixed names. For example, page 2, rows 50 and filter "x" give page=2, rows=50
        // and $filter=x.
        NameValueCollection @params = new NameValueCollection();

        @params.Add("page", page.ToString());
        @params.Add("rows", rows.ToString());
        if (!string.IsNullOrWhiteSpace(search))
        {
            @params.Add("$search", search);
        }
        if (!string.IsNullOrWhiteSpace(filter))
        {
            @params.Add("$filter", filter);
        }
        if (!string.IsNullOrWhiteSpace(orderBy))
        {
            @params.Add("$orderBy", orderBy);
        }
        if (!string.IsNullOrWhiteSpace(select))
        {
            @params.Add("$select", select);
        }

        // Unlike most paths here, this one has no leading slash. The parameters are handed to the
        // client's Get overload as a collection instead of being appended to the URL here.
        return await _valbeTraClient.Get<ListResponse<WorkorderResponse>>($"v1/workorder", @params);
    }

    public async Task<ApiResponse<AddFileResponse[]>> FilesUpload(int id, string path, bool? overwrite = null, List<FilesUploadRequest> files = null)
    {
        // path is inserted as given, e.g. id 5 and "gps" give "/v1/workorder/5/files/gps". A set
        // overwrite goes into the query, e.g. "/v1/workorder/5/files/gps?overwrite=true"; null sends none.
        var url = $@"/v1/workorder/{id}/files/{path}";
        if (overwrite.HasValue)
        {
            url += "?overwrite=" + (overwrite.Value ? "true" : "false");
        }

        // Disposing the multipart content after the awaited PostFile returns also disposes each
        // added StreamContent, and with it the caller's streams.
        using (
            var content = new MultipartFormDataContent())
        {
            // A null list posts an empty multipart body instead of failing.
            if (files != null)
            {
                foreach (var file in files)
                {
                    // Every part uses the form name "files" with the request's filename, so
                    // several files are sent as repeated fields.
                    content.Add(new StreamContent(file.Stream), "files", file.Filename);
                }
            }

            return await _valbeTraClient.PostFile<AddFileResponse[]>(endpoint: url, httpContent: content);
        }
    }

    /// <summary>
    /// Adds files as an alternative to using a Stream.
    /// </summary>
    /// <param name="id">WorkorderId</param>
    /// <param name="path">Your path structure in the dms (Documents management system). This determines where the file 
    /// is stored inside the cloud in eg. /filename.jpg(root) or customer/22/gps/filename.jpg etc.</param>
    /// <param name="base64Files">List of tuples of (Filename?, Base64 encoded file)</param>
    public async Task<ApiResponse<AddFileResponse[]>> FilesUpload(int id, string path, List<(string, string)> base64Files = null)
    {
        // Unlike the stream overload, this one has no overwrite option.
        var url = $@"/v1/workorder/{id}/files/{path}";

        var content = new MultipartFormDataContent();

        if (base64Files != null)
        {
            foreach (var file in base64Files)
            {
                // Item1 is the filename and Item2 the Base64 data. Invalid Base64 makes
                // Convert.FromBase64String throw FormatException before anything is sent.
                var stream = new MemoryStream(Convert.FromBase64String(file.Item2));
                content.Add(new StreamContent(stream), "files", file.Item1);
            }
        }

        // Substring(1) drops the leading slash, e.g. "/v1/workorder/5/files/gps" becomes
        // "v1/workorder/5/files/gps", the same relative form that List uses.
        return await _valbeTraClient.PostFile<AddFileResponse[]>(url.Substring(1), content);
    }

    /// <summary>
    /// Adds a file if it doesn't exist already.
    /// </summary>
    public async Task<ApiResponse<AddFileResponse[]>> FilesUploadIfNotExists(int id, string path, List<(string, string)> base64Files = null)
    {
        var url = $@"/v1/workorder/{id}/files/{path}";

        var content = new MultipartFormDataContent();

        if (base64Files != null)
        {
            foreach (var file in base64Files)
            {
                var stream = new MemoryStream(Convert.FromBase64String(file.Item2));
                content.Add(new StreamContent(stream), "files", file.Item1);
            }
        }

        // Builds the same content as the Base64 FilesUpload for the same path, but sends it with
        // PutFile instead of PostFile.
        return await _valbeTraClient.PutFile<AddFileResponse[]>(url.Substring(1), content);
    }
}
