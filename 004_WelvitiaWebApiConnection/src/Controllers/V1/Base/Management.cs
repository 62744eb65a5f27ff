/*
 * Sends management operations to the V1 web API. These include notifications, customer conversion,
 * PDF generation, generic table reads and writes, raw queries, remote method execution, file
 * transfer and row locking. Every method builds its URL from the shared ConnectionUrl plus an
 * endpoint path and serializes a request model to JSON. It passes that JSON, with the API key, to
 * HttpServiceHelper. The three Data write methods run FormatterHelper over each record's fields
 * first. The two DataTable reads pass ResponseFormat.Csv instead of Json. The row lock, unlock and
 * state calls all identify a row by the same code and id pair.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Threading.Tasks;
using Welvitia.Core;
using Welvitia.Core.Models;
using Welvitia.Core.WebApi.Enums;
using Welvitia.Core.WebApi.Models.V1;
using Welvitia.WebApi.Connection.Controllers.V1.Interfaces;
using Welvitia.WebApi.Connection.Enums;
using Welvitia.WebApi.Connection.Helpers;
using Welvitia.WebApi.Connection.Models;

using FileInfo = Welvitia.Core.Models.FileInfo;
using Data = Welvitia.Core.Models.Data;

namespace Welvitia.WebApi.Connection.Controllers.V1.Base
{
    internal class Management : IManagement
    {
        /// <summary>
        /// Holds the base URL and API key, which are read on every call rather than cached in the
        /// constructor.
        /// </summary>
        internal readonly ConnectionSettings connectionSettings;

        public Management(ConnectionSettings connectionSettings)
        {
            this.connectionSettings = connectionSettings;
        }

        /// <summary>
        /// Wraps the user id and notification in an AddNotification body and returns the
        /// Notification deserialized from the reply, which may be null.
        /// </summary>
        public async Task<Notification?> AddNotificationAsync(short userId, Notification notification)
        {
            return await HttpServiceHelper.PostAsync<Notification>(connectionSettings.ConnectionUrl + "/Notification", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new AddNotification() { UserId = userId, Notification = notification }), Core.WebApi.Enums.ResponseFormat.Json);
        }

        public async Task ConvertPotentialToCustomerAsync(long idPotential, string codeCustomer)
        {
            // Uses the untyped POST overload, so nothing comes back to the caller.
            await HttpServiceHelper.PostAsync(connectionSettings.ConnectionUrl + "/ConvertPotentialToCustomer", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new ConvertPotentialToCustomer() { IdPotential = idPotential, CodeCustomer = codeCustomer }));
        }

        /// <summary>
        /// Sends the form id, file name and record ids in one CreatePdf body. Any Stream returned
        /// is handed straight to the caller, who then owns it.
        /// </summary>
        public async Task<Stream?> GetPdfFormAsync(int idForm, string fileName, List<long> ids)
        {
            return await HttpServiceHelper.PostAsync<Stream>(connectionSettings.ConnectionUrl + "/GetPdfForm", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new CreatePdf() { IdForm = idForm, FileName = fileName, Id = ids }), Core.WebApi.Enums.ResponseFormat.Json);
        }

        /// <summary>
        /// Report parameters travel as a DataField list inside the CreatePdfReport body, next to
        /// the report id and file name.
        /// </summary>
        public async Task<Stream?> GetPdfReportAsync(int idReport, string fileName, List<DataField> parameters)
        {
            return await HttpServiceHelper.PostAsync<Stream>(connectionSettings.ConnectionUrl + "/GetPdfReport", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new CreatePdfReport() { IdReport = idReport, FileName = fileName, Parameters = parameters }), Core.WebApi.Enums.ResponseFormat.Json);
        }

        /// <summary>
        /// Passes table, fields, condition, order and group through untouched. When omitted, order
        /// and group stay null and maxRecords stays 0. GetDataTableAsync uses the same GetData body
        /// shape.
        /// </summary>
        public async Task<List<Data>> GetDataAsync(string table, string fields, string condition, string? order = null, string? group = null, int maxRecords = 0, bool useSettings = false)
        {
            return await HttpServiceHelper.PostAsync<List<Data>?>(connectionSettings.ConnectionUrl + "/GetData", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new GetData() { Table = table, Fields = fields, Condition = condition, Order = order, Group = group, MaxRecords = maxRecords, UseSettings = useSettings }), Core.WebApi.Enums.ResponseFormat.Json);
        }

        /// <summary>
        /// data must not be null, because the foreach dereferences it before any request. An empty
        /// list skips formatting and posts an empty JSON array.
        /// </summary>
        public async Task<List<Data>?> CreateDataAsync(List<Data> data)
        {
            var url = connectionSettings.ConnectionUrl + "/Data";
            foreach (var item in data)
            {
                // Every item must be formatted before the single serialization below, because the
                // whole list goes out in one request body.
                FormatterHelper.FormatterFields(item.Fields);
            }
            return await HttpServiceHelper.PostAsync<List<Data>?>(url, connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(data), Core.WebApi.Enums.ResponseFormat.Json);
        }

        public async Task<List<Data>> UpdateDataAsync(List<Data> data)
        {
            // Uses PUT on the same /Data path that create (POST) and delete (DELETE) use, so the
            // HTTP verb alone tells the three apart.
            var url = connectionSettings.ConnectionUrl + "/Data";
            foreach (var item in data)
            {
                FormatterHelper.FormatterFields(item.Fields);
            }
            return await HttpServiceHelper.PutAsync<List<Data>?>(url, connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(data));
        }

        public async Task DeleteDataAsync(List<Data> data)
        {
            // Delete also formats every record's fields and then sends the full list as the
            // request body.
            var url = connectionSettings.ConnectionUrl + "/Data";
            foreach (var item in data)
            {
                FormatterHelper.FormatterFields(item.Fields);
            }
            await HttpServiceHelper.DeleteAsync(url, connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(data));
        }
        public async Task<DataTable?> GetDataTableAsync(string table, string fields, string condition, string? order = null, string? group = null, int maxRecords = 0, bool useSettings = false)
        {
            // Uses the same GetData body as GetDataAsync on a different endpoint, and passes
            // ResponseFormat.Csv instead of Json for the DataTable reply.
            return await HttpServiceHelper.PostAsync<DataTable?>(connectionSettings.ConnectionUrl + "/GetDataTable", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new GetData() { Table = table, Fields = fields, Condition = condition, Order = order, Group = group, MaxRecords = maxRecords, UseSettings = useSettings }), Core.WebApi.Enums.ResponseFormat.Csv);
        }

        public async Task<DataTable?> GetQueryAsync(string query)
        {
            // The raw query text is sent unchanged inside a GetQuery body, and the reply is
            // requested as CSV.
            return await HttpServiceHelper.PostAsync<DataTable?>(connectionSettings.ConnectionUrl + "/GetQuery", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new GetQuery() { Query = query }), Core.WebApi.Enums.ResponseFormat.Csv);
        }
        public async Task<object?> ExecuteAsync(string assemblyName, string methodName, params object[] paramsArray)
        {
            // When called with no extra arguments, C# supplies an empty array rather than null, so
            // the Execute body carries an empty Params array.
            return await HttpServiceHelper.PostAsync<object>(connectionSettings.ConnectionUrl + "/Execute", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new Execute() { AssemblyName = assemblyName, MethodName = methodName, Params = paramsArray }), Core.WebApi.Enums.ResponseFormat.Json);
        }

        public async Task<FileStream?> DownloadTableFileAsync(int id)
        {
            // A GET request with the id in the query string, so id 7 gives ConnectionUrl +
            // "/DownloadTableFile?Id=7".
            return await HttpServiceHelper.GetAsync<FileStream?>($"{connectionSettings.ConnectionUrl}/DownloadTableFile?Id={id}", connectionSettings.Apikey, VersionController.V1);
        }

        public async Task<TableFileProperties?> RegisterTableFileAsync(string keyCache, TableFileProperties fileProperties)
        {
            // keyCache is sent next to the file properties in a RegisterTableFile body.
            // UploadFileAsync and RegisterFolderFileAsync take a keyCache parameter of the same
            // kind.
            return await HttpServiceHelper.PostAsync<TableFileProperties>(connectionSettings.ConnectionUrl + "/RegisterTableFile", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new RegisterTableFile() { KeyCache = keyCache, FileProperties = fileProperties }), Core.WebApi.Enums.ResponseFormat.Json);
        }

        public async Task<string?> UploadFileAsync(string keyCache, int[] bytes)
        {
            // The file content travels as an int array inside the JSON body together with
            // keyCache, and the string result comes from the JSON reply.
            return await HttpServiceHelper.PostAsync<string>(connectionSettings.ConnectionUrl + "/UploadFile", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new UploadFile() { KeyCache = keyCache, Bytes = bytes }), Core.WebApi.Enums.ResponseFormat.Json);
        }

        public async Task<StateRowLock?> GetStateRowAsync(string code, long id)
        {
            // code and id identify the row, and LockRowAsyncAsync and UnlockRowAsync take the same
            // pair.
            return await HttpServiceHelper.PostAsync<StateRowLock>(connectionSettings.ConnectionUrl + "/GetStateRow", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new RowState() { Code = code, Id = id }), Core.WebApi.Enums.ResponseFormat.Json);
        }

        public async Task LockRowAsyncAsync(string code, long id, string process)
        {
            // Only the lock call also carries process. Lock and unlock are both untyped PUT calls
            // with nothing returned.
            await HttpServiceHelper.PutAsync(connectionSettings.ConnectionUrl + "/LockRow", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new RowLock() { Code = code, Id = id, Process = process }));
        }

        public async Task UnlockRowAsync(string code, long id)
        {
            await HttpServiceHelper.PutAsync(connectionSettings.ConnectionUrl + "/UnlockRow", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new RowUnlock() { Code = code, Id = id }));
        }

        /// <summary>
        /// subfolder may be null and is passed as-is. DownloadFolderFileAsync sends this same
        /// GetFolderFile body, and only the endpoint differs.
        /// </summary>
        public async Task<FileInfo?> GetFolderFileInfoAsync(FilesFolderType folderType, string? subfolder, string fileName)
        {
            return await HttpServiceHelper.PostAsync<FileInfo?>(connectionSettings.ConnectionUrl + "/GetFolderFileInfo", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new GetFolderFile() { FolderType = folderType, Subfolder = subfolder, FileName = fileName}), Core.WebApi.Enums.ResponseFormat.Json);
        }

        public async Task<List<FileInfo>?> GetFolderFilesAsync(FilesFolderType folderType, string? subfolder)
        {
            return await HttpServiceHelper.PostAsync<List<FileInfo>?>(connectionSettings.ConnectionUrl + "/GetFolderFiles", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new GetFolder() { FolderType = folderType, Subfolder = subfolder }), Core.WebApi.Enums.ResponseFormat.Json);
        }

        public async Task<FileInfo?> RegisterFolderFileAsync(string keyCache, FilesFolderType folderType, string? subfolder, FileInfo fileInfo, bool overwrite = false)
        {
            // overwrite defaults to false and is sent explicitly in the RegisterFile body together
            // with the keyCache, folder and file info.
            return await HttpServiceHelper.PostAsync<FileInfo?>(connectionSettings.ConnectionUrl + "/RegisterFolderFile", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new RegisterFile() { KeyCache = keyCache, FolderType = folderType, Subfolder = subfolder, FileInfo = fileInfo, Overwrite = overwrite }), Core.WebApi.Enums.ResponseFormat.Json);
        }

        public async Task<Stream?> DownloadFolderFileAsync(FilesFolderType folderType, string? subfolder, string fileName)
        {
            return await HttpServiceHelper.PostAsync<Stream?>(connectionSettings.ConnectionUrl + "/DownloadFolderFile", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new GetFolderFile() { FolderType = folderType, Subfolder = subfolder, FileName = fileName }), Core.WebApi.Enums.ResponseFormat.Json);
        }
    }
}
