' Deployment script step whose T-SQL is the text passed to its constructor; this class never reads
' the column, type, nullability, default and error-handling fields it declares.
Imports Microsoft.SqlServer.Dac.Deployment

Public Class ZCambiaTipoDatoCampoTablaStep
    Inherits DeploymentScriptStep
    Public NombreTabla As String
    Public NombreCampo As String
    Public TipoDatoNew As String
    Public IgnorarErrores As Boolean
    Public AdmiteNulos As Boolean
    Public NombreDefault As String
    Public ValorDefault As String

    Public Sub New(ByVal text As String)
        MyBase.New(text)
    End Sub

    Public Overloads Overrides Function GenerateTSQL() As IList(Of String)
        Return MyBase.GenerateTSQL()
    End Function

End Class
