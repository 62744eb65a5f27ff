/*
 * Request body naming a folder by its FilesFolderType and a subfolder name.
 */
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class GetFolder
    {
        [JsonRequired]
        public FilesFolderType FolderType { get; set; }

        [JsonRequired]
        public string Subfolder { get; set; }
    }
}
