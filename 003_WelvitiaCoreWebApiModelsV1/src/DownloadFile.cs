/*
 * Request body naming a file by folder type, subfolder and name, and one block of it by index and
 * length.
 */
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class DownloadFile
    {
        [JsonRequired]
        public FilesFolderType FolderType { get; set; }

        [JsonRequired]
        public string Subfolder { get; set; }

        [JsonRequired]
        public string FileName { get; set; }

        [JsonRequired]
        public int IndexBlock { get; set; }

        [JsonRequired]
        public int LenghtBlock { get; set; }
    }
}
