/*
 * Request body that registers a FileInfo under a cache key, in a folder type and subfolder.
 */
using Welvitia.Core.Models;
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class RegisterFile
    {
        [JsonRequired]
        public string KeyCache { get; set; }

        [JsonRequired]
        public FilesFolderType FolderType { get; set; }

        [JsonRequired]
        public string Subfolder { get; set; }

        [JsonRequired]
        public FileInfo FileInfo { get; set; }

        /// <summary>
        /// Optional; false when absent.
        /// </summary>
        public bool Overwrite { get; set; }
    }
}
