''' <summary>
''' Valores de los parámetros de una sentencia SQL (@1..@n), con índice en base 1.
''' </summary>
Public Class DataParameters

    Private ReadOnly _values As List(Of Object)

    Public Sub New(ParamArray values As Object())
        _values = New List(Of Object)(values)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _values.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As Object
        Get
            Return _values(index - 1)
        End Get
    End Property

End Class
