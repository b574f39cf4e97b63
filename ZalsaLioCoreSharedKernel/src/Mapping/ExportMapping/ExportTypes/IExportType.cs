/*
 * SetNext links handlers by returning an IExportType, and Invoke maps meta to a pair of a Type and
 * its data.
 */
using System;

namespace ZalsaLio.Core.SharedKernel.Mapping.ExportMapping.ExportTypes
{
    public interface IExportType
    {
        IExportType SetNext(IExportType exportType);
        (Type ExportType, object Data) Invoke(ExportTypeMeta meta);
    }
}
