Imports System.Data
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Xml
Imports Newtonsoft.Json

Public Class HelperWebApi

#Region "Public functions"

    Public Shared Async Function GetQueryAsync(url As String, token As String, query As String) As Task(Of DataTable)
        ' JsonConvert.ToString quotes and escapes the text, so a query of SELECT 1 gives {"query":
        ' "SELECT 1"}; Nothing is sent as an empty string.
        Dim data As String = $"{{""query"": {JsonConvert.ToString(If(query, String.Empty))}}}"
        ' True asks the server for XML, which ResponseToResultAsync parses into a DataTable.
        Return Await PostAsync(Of DataTable)($"{url}/GetQuery", token, data, True)
    End Function

#End Region

#Region "Private methods"

    Public Const KEY_URI As String = "ApiUri"
    Public Const KEY_TOKEN As String = "ApiKey"

    ''' <summary>
    ''' DataTable.ReadXml needs the XML to carry a schema that defines the table and its columns.
    ''' </summary>
    Private Shared Function DeserializeDataTable(xml As String) As DataTable
        Using stringReader As New StringReader(xml)
            Dim table As New DataTable
            table.ReadXml(stringReader)
            stringReader.Close()
            Return table
        End Using
    End Function

    Private Shared Function DeserializeObject(Of T)(value As String) As T
        Return CType(JsonConvert.DeserializeObject(value, GetType(T)), T)
    End Function

    ''' <summary>
    ''' Builds a new HttpClient per call with the API version and key headers, posts the JSON body,
    ''' throws on any non-success status before parsing, and only then converts the body into
    ''' TResult.
    ''' </summary>
    Private Shared Async Function PostAsync(Of TResult)(url As String, token As String, jsonContent As String, formatXml As Boolean) As Task(Of TResult)
        Try

            Using client As New HttpClient()
                client.DefaultRequestHeaders.Add("JsonConverter", "true")
                client.DefaultRequestHeaders.Add("X-ApiVersion", "1")
                client.DefaultRequestHeaders.Add("X-ApiKey", token)

                If formatXml Then
                    client.DefaultRequestHeaders.Add("Accept", "application/xml")
                End If

                Using response As HttpResponseMessage = Await client.PostAsync(url, New StringContent(jsonContent, Encoding.UTF8, "application/json"))

                    Await ResponseToExceptionAsync(response)

                    Return Await ResponseToResultAsync(Of TResult)(response)
                End Using
            End Using

        Catch ae As Exception
            Throw ae
        End Try

    End Function

    Private Shared Async Function ResponseToExceptionAsync(response As HttpResponseMessage) As Task
        ' Uses the response body as the message, or the status name (for example "NotFound" for a
        ' 404) when the body is blank.
        If Not response.IsSuccessStatusCode Then
            Dim msg As String = Await response.Content.ReadAsStringAsync()

            If String.IsNullOrWhiteSpace(msg) Then
                Throw New Exception(response.StatusCode.ToString())
            Else
                Throw New Exception(msg)
            End If
        End If
    End Function

    Private Shared Async Function ResponseToResultAsync(Of TResult)(response As HttpResponseMessage) As Task(Of TResult)
        Dim result As TResult
        Dim xml As String = Await response.Content.ReadAsStringAsync()

        ' DataTable results come from XML and everything else from JSON. Going through CObj boxes
        ' the DataTable so it can be converted to the generic TResult.
        If GetType(TResult) Is GetType(DataTable) Then
            result = CType(CObj(DeserializeDataTable(xml)), TResult)
        Else
            result = DeserializeObject(Of TResult)(xml)
        End If

        Return result
    End Function

#End Region

End Class
