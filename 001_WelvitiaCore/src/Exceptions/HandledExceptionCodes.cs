namespace Welvitia.Core.Exceptions
{
    /// <summary>
    /// Códigos de estado con los que el servidor devuelve un error controlado.
    /// The value is the HTTP status code of the response, so a code received from the server
    /// casts directly to this enum.
    /// </summary>
    public enum HandledExceptionCodes
    {
        BadRequest = 400,
        Unauthorized = 401,
        Forbidden = 403,
        NotFound = 404,
        Conflict = 409
    }
}
