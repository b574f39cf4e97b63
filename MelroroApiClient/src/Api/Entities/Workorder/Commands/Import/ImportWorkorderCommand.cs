/*
 * Request body that Workorder.Import posts as given. Data is typed as object and DefaultValues as
 * a string-keyed dictionary, so any payload can be placed there, and nothing here checks its
 * shape.
 */
using System.Collections.Generic;

namespace Melroro.ApiClient.Api.Entities.Workorder.Commands.Import;

public class ImportWorkorderCommand
{
    public int CompanyId { get; set; }
    public string DefaultProject { get; set; }
    public bool UpdateIfExists { get; set; }
    public string ExternalSystem { get; set; }
    public object Data { get; set; }
    public Dictionary<string, object> DefaultValues { get; set; }
    public bool ExistingProjectRequired { get; set; }
}
