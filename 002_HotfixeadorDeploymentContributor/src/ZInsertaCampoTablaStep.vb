' Deployment script step whose T-SQL is the text passed to its constructor; the new-column fields
' for position, default, debug and view refresh are never read by this class.
Imports Microsoft.SqlServer.Dac.Deployment

Public Class ZInsertaCampoTablaStep
    Inherits DeploymentScriptStep

    Public Tabla As String
    Public Campo As String
    Public Tipo As String
    Public [Nullable] As Boolean
    Public Antes As String
    Public CadenaDefault As String
    Public Debug As Boolean
    Public RefrescaVistas As Boolean
    Public NombreDefault As String
    Public IndiceNuevoCampo As Integer

    Public Sub New(ByVal text As String)
        MyBase.New(text)
    End Sub

    Public Overloads Overrides Function GenerateTSQL() As IList(Of String)
        Return MyBase.GenerateTSQL()
    End Function

End Class
