using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    /// <summary>
    /// No method takes credentials, since they are given once to
    /// IValbeTraRepositoryFactory.Create. File calls name a file by work-order id plus path.
    /// </summary>
    public interface IValbeTraRepository
    {
        IEnumerable<WorkorderDtoResult> GetNewWorkorders(INewWorkordersDto dto);
        IEnumerable<WorkorderCommentsDtoResult> GetNewWorkorderComments(INewWorkorderCommentsDto dto);
        void UpdateWorkorderStatus(IUpdateWorkorderStatusDto dto);
        void AddWorkorderComment(IAddWorkorderCommentDto dto);
        void AddTimeReport(IAddTimeReportDto dto);
        void UploadFile(int workorderId, string path, byte[] bytes);
        IEnumerable<FileInfoResponse> GetNewWorkorderFiles(DateTime fetchFrom);
        byte[] DownloadFile(int workorderId, string path);
        FolderResponse GetWorkorderFiles(int workorderId);
    }
}
