/*
 * A request carrying files plus form fields for one multipart upload call.
 */
using System.Collections.Generic;
using System.Collections.Specialized;

namespace Melroro.Tools.RestApi.Interfaces
{
    public interface IUploadFileRequest : IRequest
    {
        IEnumerable<IUploadFile> Files { get; }
        NameValueCollection UploadData { get; }
    }
}
