using Welvitia.Core.Models;
using Welvitia.Core;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Threading.Tasks;
using FileInfo = Welvitia.Core.Models.FileInfo;
using Data = Welvitia.Core.Models.Data;

namespace Welvitia.WebApi.Connection.Controllers.V1.Interfaces
{
    /// <summary>
    /// Gestion
    /// <para>Clase que gestiona las peticiones de información relacionadas con Gestión.</para>
    /// </summary>
    public interface IManagement
    {
        /// <summary>
        /// This method allows you to add a notification to a user
        /// </summary>
        /// <param name="userId">It is the user ID</param>
        /// <param name="notification">Model with the notification to be added</param>
        /// <returns>It returns a model with the information of the notification</returns>
        Task<Notification> AddNotificationAsync(short userId, Notification notification);

        /// <summary>
        /// Converts a potential to a customer
        /// </summary>
        /// <param name="idPotential">It is the potential ID dsetcode</param>
        /// <param name="codeCustomer">It is the code customer</param>
        Task ConvertPotentialToCustomerAsync(long idPotential, string codeCustomer);        

        /// <summary>
        /// Obtiene el pdf de la ficha.
        /// </summary>
        /// <param name="idForm">Id of form required</param>
        /// <param name="fileName">Ex: medias.pdf o albaran.JPG or Informe.pdf or ... or ... </param>
        /// <param name="ids">It is a list of ids</param>
        /// <returns>It returns a form filled in as a pdf file.</returns>
        Task<Stream> GetPdfFormAsync(int idForm, string fileName, List<long> ids);

        /// <summary>
        /// It returns the file in pdf format from the report configuration and the parameters supplied.
        /// </summary>
        /// <param name="idReport">It is the identifier of the report settings</param>
        /// <param name="fileName">It recites the name of the file, example: report.pdf</param>
        /// <param name="parameters">It is the list of parameters that the report needs</param>
        /// <returns>If it is successful, the report file is returned in stream format</returns> 
        Task<Stream> GetPdfReportAsync(int idReport, string fileName, List<DataField> parameters);

        /// <summary>
        /// It returns the query performed generically, allowing conditions, order, grouping and selecting fields.
        /// </summary>
        /// <param name="table">database dsetcode</param>
        /// <param name="fields">fields of the table seperated by commas and the mathematical functions to be applied only accept sql server (math functions) sum, min, max, avg, round, ceiling . Example Amount,sum(Amount) or sum(Amount) or avg(Amount) or round(Amount) or ceiling(Amount) or Amount,min(Amount) or Amount,max(Amount)</param>
        /// <param name="condition">condition to filter the search. Ex Amount*3>5</param>
        /// <param name="order">request of order. If not filled, no ordering is performed. Ex. order Amount*3 desc</param>
        /// <param name="group">grouping request. If it is not filled, no grouping is performed. Ex. group Amount*3</param>        
        /// <param name="maxRecords">Maximum number of records returned in the query</param>
        /// <param name="useSettings">param to indicate if want to use settings associated to table in gestion. If false (and parameter not send) then not use settings</param>
        /// <returns>If successful, all the queried records are returned.</returns>
        Task<List<Data>> GetDataAsync(string table, string fields, string condition, string order = null, string group = null, int maxRecords = 0, bool useSettings = false);

        /// <summary>
        /// It creates records in Gestion.
        /// </summary> 
        /// <param name="data">List Data model</param> 
        /// <returns>If successful, it returns a list of the created models and their generated keys.</returns>
        Task<List<Data>> CreateDataAsync(List<Data> data);

        /// <summary>
        /// It updates records in Gestion.
        /// </summary>        
        /// <param name="data">List Data model</param>       
        /// <returns>If successful, it returns a list of modified models with their respective keys.</returns>
        Task<List<Data>> UpdateDataAsync(List<Data> data);

        /// <summary>
        /// It deletes records in Gestion.
        /// </summary>        
        /// <param name="data">List Data model</param>       
        /// <returns>If successful it deletes the records.</returns>
        Task DeleteDataAsync(List<Data> data); 

        /// <summary>
        /// It returns a datatable with the query performed generically, allowing conditions, order, grouping and selecting fields.
        /// </summary>
        /// <param name="table">The bd database table. Ex: "TableFiles" for fileTable, "Customers" for information about customers, "Products" for products, etc...</param>
        /// <param name="fields">fields of the table separated by commas and the applied math functions, only accepts sql server (math functions) such as sum , min , max , avg , round , ceiling , Ex Amount, sum(Amount) or sum(Amount) or avg(Amount) or round(Amount) or ceiling(Amount) or Amount, min(Amount) or Amount, max(Amount)</param>
        /// <param name="condition">condition to filter the search. Ex Amount*3 > 5</param>
        /// <param name="order">request of order.  If not filled, no ordering is performed. Ex. order Amount*3 desc</param>
        /// <param name="group">grouping request.  If it is not filled no grouping is performed. Ex. group Amount*3</param>        
        /// <param name="maxRecords">Maximum number of records returned by the query</param>
        /// <param name="useSettings">param to indicate if you want to use settings associated with the table in Gestión. If false (and parameter not sent), then settings are not used</param> 
        /// <returns>If it is correct, all queried records are returned in a DataTable</returns>
        Task<DataTable> GetDataTableAsync(string table, string fields, string condition, string order = null, string group = null, int maxRecords = 0, bool useSettings = false);

        /// <summary>
        /// It returns a query created for DataTable. 
        /// <para>Allows relational queries, multiple data sources, with internal SQL commands (select, from , union, join, inner, left, right , outer, full, order by, group by, where, between) modifiers, conditions, order, grouping and field selection.
        /// Each data source (from, join, union) has a special structure that must meet the following rules:</para>
        /// <para>- Never start a condition with the word AND. Ex: and field = 1</para>
        /// <para>- A data source always starts with FROM or join.</para>
        /// <para>- On the other hand, you need to set an alias for each source. Ex: from customers tl, join suppliers t2.</para>
        /// <para>- If a source has an alias defined, then you always have to use the alias to access the fields.</para>
        /// <para>- Another important thing, you cannot use an alias that is a database word. For example, such as customers as left, in that case you get a database error.</para>
        /// <para>- And finally, you have to respect the order: FROM -> UNION -> JOIN -> SELECT -> WHERE -> ORDER BY -> GROUP BY.</para>
        /// <para>For example you can set a query like this:</para>
        /// <para>"select t1.Code as CustomerCode, t1.Name, t1.Email, t1.TelephoneNumber, t1.Observations, t2.Code as BudgetCode, t2.TotalAmount, t2.Date, t2.AcceptanceDate, t2.CustomerCode, t3.Code as InvoiceCode, t3.Date, t4.Code as WorkOrdersInProgressCode, t4.Amount, from customers t1 inner join budgets t2 on t1.Code = t2.CustomerCode left join invoices t3 on t2.Code = t3.CodeBudget left join worksorder t4 on t2.Code = t4.CodeBudget where t2.AcceptanceDate Is Not Null order by t2.Date"</para>
        /// </summary>
        /// <param name="query">Definition of the query to run, according to the above syntax.</param>       
        /// <returns>If it is correct, all queried records are returned in a DataTable</returns>
        Task<DataTable> GetQueryAsync(string query);

        /// <summary>
        /// Run the method of a library with one more parameters.
        /// <para>Important: The Execute method must be configured in the web application of the client, the client charges the library, once the library is charged, then it is posible running one method.</para>
        /// <para>Ex. Execute("CmxCore.ModuleStore", "CreateDocumentLog", 260922195L, 5, false, true)</para>
        /// <para>Is diferent if the excecute runs a method without result (procedure) or with result(function)</para>
        /// <para>Procedure: Ex. Execute("CmxCore.ModuleStore", "CreateDocumentLog", 260922195L, 5, false, true)</para>
        /// <para>Function: Ex. object customer = await client.V1.Management.ExecuteAsync("CmxCore.ModuleCustomer", "LoadCustomer", "00001232");         
        ///                    string name = (string)((DataTable)customer).Rows[0][0];</para>
        /// </summary>
        /// <param name="assemblyName">Name library</param>
        /// <param name="methodName">Name method</param>
        /// <param name="paramsArray">Array of parameters</param>
        /// <returns>If it is correct, it returns object ierror or result</returns>
        Task<object> ExecuteAsync(string assemblyName, string methodName, params object[] paramsArray);
        /// <summary>
        /// Register a new file in upload cache.
        /// </summary>
        /// <param name="keyCache">Key is a hash file to identify unique file</param>
        /// <param name="fileProperties">Required properties</param>
        /// <returns>Returns a confirmation that the file has been registered correctly</returns>
        Task<TableFileProperties> RegisterTableFileAsync(string keyCache, TableFileProperties fileProperties);

        /// <summary>
        /// This method returns a record file from Gestion table.
        /// </summary>
        /// <param name="id">File id</param>
        /// <returns>It returns a file stream with the file information</returns>
        Task<System.IO.FileStream> DownloadTableFileAsync(int id);

        /// <param name="keyCache">Key is a hash file to identify unique file</param>
        /// <param name="bytes">An array of bytes that represent a file</param>
        Task<string> UploadFileAsync(string keyCache, int[] bytes);

        /// <summary>
        /// It returns the locked record status for the indicated record.
        /// </summary>
        /// <param name="code">It is the code of the database table in which we want to know the locked status.</param>        
        /// <param name="id">It is the id of the record in the database table.</param>
        /// <returns>It returns the locked record status for the indicated record</returns>
        Task<StateRowLock> GetStateRowAsync(string code, long id);

        /// <summary>
        /// It locks the database record
        /// </summary>
        /// <param name="code">It is the code of the database table in which we want to know the locked status.</param>        
        /// <param name="id">It is the id of the record in the database table.</param>
        /// <param name="process">It is the name of the process running when locking the record.</param>
        /// <returns>It locks the database record</returns>
        Task LockRowAsyncAsync(string code, long id, string process);

        /// <summary>
        /// It unlocks the database record
        /// </summary>
        /// <param name="code">It is the code of the database table in which we want to know the locked status.</param>        
        /// <param name="id">It is the id of the record in the database table.</param>
        /// <returns>It unlocks the database record</returns>
        Task UnlockRowAsync(string code, long id);

        /// <summary>
        /// This method allows you to get the information of one file that is stored in some of the available folders.
        /// </summary>
        /// <param name="folderType">Folder type to get</param>
        /// <param name="subfolder">Name of subfolder to get. If null or empty then returns the files of the root folder</param>
        /// <param name="fileName">Name of the file, Ex: ALBARAN_V_2003231533.PDF.</param>
        /// <returns>It returns the file information</returns>
        Task<FileInfo> GetFolderFileInfoAsync(FilesFolderType folderType, string subfolder, string fileName);

        /// <summary>
        /// This method allows you to get the files that are stored in some of the available folders.
        /// </summary>
        /// <param name="folderType">Folder type to get</param>
        /// <param name="subfolder">Name of subfolder to get. If null or empty then returns the files of the root folder</param>        
        /// <returns>It returns a list of the corresponding folder</returns>
        Task<List<FileInfo>> GetFolderFilesAsync(FilesFolderType folderType, string subfolder);

        /// <summary>
        /// It allows saving a file to a specific folder
        /// </summary>
        /// <param name="keyCache">Key is a hash file to identify unique file</param>
        /// <param name="folderType">Folder type that was uploaded to</param>
        /// <param name="subfolder">Name of subfolder to upload to. If null or empty then uploads it directly into the root folder</param>
        /// <param name="fileInfo">Information file</param>        
        /// <param name="overwrite">Overwrite if exist</param>        
        /// <returns>It send back the file info</returns>
        Task<FileInfo> RegisterFolderFileAsync(string keyCache, FilesFolderType folderType, string subfolder, FileInfo fileInfo, bool overwrite = false);

        /// <summary>
        /// It allows to download a file from a specific folder
        /// </summary>
        /// <param name="folderType">Folder type of the file that you want to download</param>
        /// <param name="subfolder">Name of subfolder. If null or empty then toe file will be downloaded from the root folder</param>
        /// <param name="fileName">Name of the file you want to download, Ex: ALBARAN_V_2003231533.PDF</param>        
        /// <returns>It returns a stream with the file information</returns>
        Task<Stream> DownloadFolderFileAsync(FilesFolderType folderType, string subfolder, string fileName);
    }
}
