''' <summary>
''' Excepción de datos del almacén; Converted indica que el mensaje se ha traducido a un texto para el usuario.
''' </summary>
Public Class DataException
    Inherits System.Data.DataException

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Public Property Converted As Boolean

End Class
