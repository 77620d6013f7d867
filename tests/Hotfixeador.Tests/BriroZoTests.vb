Imports Xunit

Public Class BriroZoTests

    <Fact>
    Public Sub ZInsertaCampoTablaStep_DevuelveElSqlConElQueSeCreo()
        Dim sql As String = "EXEC zInsertaCampoTabla 'Cliente','Alias','nvarchar(50)',1,'','',0,1"
        ' Tabla and Campo get other values, so the assertion shows that GenerateTSQL returns the
        ' constructor's SQL unchanged.
        Dim paso As New BriroZo.ZInsertaCampoTablaStep(sql) With {.Tabla = "Otra", .Campo = "Otro"}

        Assert.Equal({sql}, paso.GenerateTSQL())
    End Sub

End Class
