' Deployment script step returning its constructor's text as T-SQL; the old type, description,
' null, default and error fields are never read by this class.
Imports Microsoft.SqlServer.Dac.Deployment

Public Class ZCambiaTipoDatoTablaStep
    Inherits DeploymentScriptStep
    Public TipoDatoOld As String
    Public Descrip As String
    Public TipoNull As String
    Public IgnorarErrores As Boolean
    Public NuevoDefault As String

    Public Sub New(ByVal text As String)
        MyBase.New(text)
    End Sub
    Public Overloads Overrides Function GenerateTSQL() As IList(Of String)
        Return MyBase.GenerateTSQL()
    End Function
End Class
