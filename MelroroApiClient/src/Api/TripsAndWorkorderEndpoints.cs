using Melroro.ApiClient.Api.Entities.Workorder.Commands.AddComment;
using Melroro.ApiClient.Api.Entities.Workorder.Commands.Import;
using Melroro.ApiClient.Client;
using Melroro.ApiClient.Responses;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Melroro.ApiClient.Api;

public interface ITripsEndpoints
{
    Task<ApiResponse<string>> ProcessGeoshapeRules();
    /// <summary>
    /// Null sends no maxToProcess parameter.
    /// </summary>
    Task<ApiResponse<string>> ProcessSpeedLimit(int? maxToProcess = null);
}

public interface IWorkorderEndpoints
{
    /// <summary>
    /// Get the folder structure and files from a path.
    /// </summary>
    Task<ApiResponse<FolderResponse>> GetFolderStructure(int workorderId, string path = null);

    /// <summary>
    /// Get a file from a given path.
    /// </summary>
    Task<byte[]> GetFile(int workorderId, string path, int width = 0, int height = 0);

    /// <summary>
    /// page and rows are always sent. Blank search, filter, orderBy and select are left out.
    /// </summary>
    Task<ApiResponse<ListResponse<WorkorderResponse>>> List(int page = 1, int rows = 100, string search = null,
        string filter = null, string orderBy = null, string select = null);

    Task<ApiResponse<AddFileResponse[]>> FilesUpload(int id, string path, bool? overwrite = null, List<Model.FilesUploadRequest> files = null);
    /// <summary>
    /// Each tuple is (filename, base64 content). Content that is not valid base64 throws before
    /// sending.
    /// </summary>
    Task<ApiResponse<AddFileResponse[]>> FilesUpload(int id, string path, List<(string, string)> files);
    /// <summary>
    /// PUT variant of the base64 upload, adding only files not already present.
    /// </summary>
    Task<ApiResponse<AddFileResponse[]>> FilesUploadIfNotExists(int id, string path, List<(string, string)> files);

    Task<ApiResponse<CommentResponse>> CommentsAdd(int workorderId, CommentsAddCommand command);

    /// <summary>
    /// Adds a comment if the content doesn't already exist on the workorder.
    /// </summary>
    Task<ApiResponse<CommentResponse>> CommentsAddIfNotExists(int workorderId, CommentsAddCommand command);

    Task<ApiResponse<ImportWorkorderResponse>> Import(ImportWorkorderCommand command);
}
