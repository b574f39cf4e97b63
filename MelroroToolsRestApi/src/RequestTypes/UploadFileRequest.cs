/*
 * Multipart upload request that holds the files and turns an optional data object into form
 * fields. Its client gets default credentials and authorization but no Content-Type, because the
 * upload sets a multipart type itself.
 */
using Melroro.Tools.RestApi.Interfaces;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Net;

namespace Melroro.Tools.RestApi.RequestTypes
{
    public class UploadFileRequest : BaseRequest, IUploadFileRequest
    {
        private readonly object _data;
        public IEnumerable<IUploadFile> Files { get; }
        public NameValueCollection UploadData => GetUploadData();

        public UploadFileRequest(string endpoint, IAuthorization authorization, IEnumerable<IUploadFile> files, object data = null)
            : base(endpoint, authorization)
        {
            _data = data;
            Files = files;
        }

        public override WebClient CreateWebClient()
        {
            var wc = new WebClient();
            wc.UseDefaultCredentials = true;

            Authorization?.SetAuthorizationToRequest(wc);
            return wc;
        }

        /// <summary>
        /// Rebuilt on every read of UploadData from the object's non-null public properties,
        /// formatted with ToString. So new { folder = "a", size = 3 } gives folder=a and size=3.
        /// The upload sends these fields in the URL query string.
        /// </summary>
        private NameValueCollection GetUploadData()
        {
            var formData = new NameValueCollection();
            _data?.GetType().GetProperties().ToList().ForEach(p =>
            {
                var value = p.GetValue(_data, null);
                if (value != null)
                {
                    formData.Add(p.Name, value.ToString());
                }
            });
            return formData;
        }
    }
}
