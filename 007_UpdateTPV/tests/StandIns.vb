''' <summary>
''' The WebApi script is started with a fixed key and the TPV and script versions to offer, and Url
''' gives its HTTP address.
''' </summary>
Public Class WebApiStandIn
    Inherits StandIn

    Public Const ApiKey As String = "tests-key"

    Public Sub New()
        MyBase.New("stubs/WebApi/start.sh", $"--key {ApiKey} --tpv-version 5.0.0.2 --tpv-version-script 3")
    End Sub

    Public ReadOnly Property Url As String
        Get
            Return $"http://127.0.0.1:{Port}"
        End Get
    End Property

End Class
