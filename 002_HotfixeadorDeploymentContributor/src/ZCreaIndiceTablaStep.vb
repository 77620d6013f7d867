' Deployment script step returning its constructor text unchanged as T-SQL; this class never reads
' the index name, uniqueness, clustering, column and option fields.
Imports Microsoft.SqlServer.Dac.Deployment

Public Class ZCreaIndiceTablaStep
    Inherits DeploymentScriptStep

    Public NombreTabla As String
    Public NombreClave As String
    Public Unique As Boolean
    Public Clustered As Boolean
    Public Campos As String
    Public CamposIncluidos As String
    Public Opciones As String

    Public Sub New(ByVal text As String)
        MyBase.New(text)
    End Sub

    Public Overloads Overrides Function GenerateTSQL() As IList(Of String)
        Return MyBase.GenerateTSQL()
    End Function

End Class
