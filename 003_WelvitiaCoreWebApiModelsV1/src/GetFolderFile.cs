/*
 * Extends GetFolder with a required FileName; all three properties must be present.
 */
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class GetFolderFile : GetFolder
    {
        [JsonRequired]
        public string FileName { get; set; }
    }
}
