' A DacFx deployment script step that holds a fixed block of T-SQL text and returns it when the
' deployment plan builds its script.
Imports Microsoft.SqlServer.Dac.Deployment
Imports Microsoft.SqlServer.Dac.Model
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Public Class ZInsertaCampoTablaStep
    Inherits DeploymentScriptStep

    Public Tabla, Campo, Tipo As String
    Public Nullable As Boolean
    Public Antes As String
    Public CadenaDefault As String
    Public Debug As Boolean
    Public RefrescaVistas As Boolean
    Public NombreDefault As String
    Public IndiceNuevoCampo As Integer


    Public Sub New(ByVal text As String)
        MyBase.New(text)

    End Sub

    ''' <summary>
    ''' Returns the base class's statements, which come from the text given to the constructor.
    ''' </summary>
    Public Overrides Function GenerateTSQL() As System.Collections.Generic.IList(Of String)

        Return MyBase.GenerateTSQL()

    End Function

End Class
