/*
 * One file part for a multipart upload; disposing it releases its content stream.
 */
using System;
using System.IO;

namespace Melroro.Tools.RestApi.Interfaces
{
    public interface IUploadFile : IDisposable
    {
        string FormName { get; }
        string Filename { get; }
        string ContentType { get; }
        Stream Stream { get; }
    }
}
