' Deployment script step whose T-SQL is the text given to its constructor; this class itself never
' reads the table, key, column, clustering and option fields.
Imports Microsoft.SqlServer.Dac.Deployment

Public Class ZCambiaPKTablaStep
    Inherits DeploymentScriptStep

    Public NombreTabla As String
    Public NombreClave As String
    Public Campos As String
    Public Clustered As Boolean
    Public Opciones As String

    Public Sub New(ByVal text As String)
        MyBase.New(text)
    End Sub

    Public Overloads Overrides Function GenerateTSQL() As IList(Of String)
        Return MyBase.GenerateTSQL()
    End Function

End Class
