Imports Renravia.Datos
Imports Renravia.Utilidades
Imports Microsoft.SqlServer.TransactSql.ScriptDom


Public Class ParseadorScriptPersonalizado

  ''' <summary>
  ''' Only the SQL Server 2008 to 2019 parsers are mapped. Any other SqlVersion returns Nothing, the
  ''' later Parse call on it throws, and the callers' Catch reports that through aError.
  ''' </summary>
  Public Shared Function GetParser(aVersion As SqlVersion) As TSqlParser
    Dim lRes As TSqlParser = Nothing
    Select Case aVersion
      Case SqlVersion.Sql100
        ' False is initialQuotedIdentifiers, so double-quoted text parses as a string literal
        ' unless the script sets QUOTED_IDENTIFIER ON.
        lRes = New TSql100Parser(False)
      Case SqlVersion.Sql110
        lRes = New TSql110Parser(False)
      Case SqlVersion.Sql120
        lRes = New TSql120Parser(False)
      Case SqlVersion.Sql130
        lRes = New TSql130Parser(False)
      Case SqlVersion.Sql140
        lRes = New TSql140Parser(False)
      Case SqlVersion.Sql150
        lRes = New TSql150Parser(False)
    End Select
    Return lRes
  End Function

  ''' <summary>Procesa un Stored Procedure de base con un parseador de la version 130 para comparar con el script de cliente
  ''' y devuelve un Create Procedure con la versión de cliente, pero alterando el nombre a crear, por si el SP es cliente,
  ''' evitando así que en la comparación salgan diferencias falsas debidas a la presencia o no de SET ANSI_NULLS y QUOTED_IDENTIFIERS recomendadas en la versión 130
  ''' o si por el contrario, se trata de un update</summary>
  ''' <param name="aVersion">Versión mínima del parseador requerida para procesar el script</param>
  ''' <param name="aObjeto">Mínimo objeto a parsear, mostrado en caso de error</param>
  ''' <param name="aScriptVacia">Script de base de datos sin modificar (versión sin cliente)</param>
  ''' <param name="aScriptCliente">Script de base de datos de cliente</param>
  ''' <param name="aError">Error de salida en caso de surgir</param>
  ''' <returns>Script vacío, con los cambios de el de cliente, devuelve nothing en caso de excepción o no posibilidad de implementación</returns>
  Public Shared Function ProcesaStoredProcedure(aVersion As SqlVersion, aObjeto As String, aScriptVacia As String, aScriptCliente As String, ByRef aError As String) As String
    ' The output keeps the standard header, with its name and parameters and with CREATE turned
    ' into ALTER, followed by the client text from its AS onward. Example: standard "CREATE
    ' PROCEDURE dbo.p @a int AS SELECT 1" with client "CREATE PROCEDURE dbo.p_x @a int AS SELECT
    ' 2" gives "ALTER PROCEDURE dbo.p @a int AS SELECT 2". On any failure it returns Nothing and
    ' sets aError. On success aError keeps whatever it held, so check the result rather than
    ' aError.
    Dim lRes As String
    Try

      'Creamos los objetos necesarios para parsear
      Dim lTRDrbCliente As New System.IO.StringReader(aScriptCliente)
      Dim lTRDrbVacia As New System.IO.StringReader(aScriptVacia)
      Dim lParserCliente As TSqlParser = ParseadorScriptPersonalizado.GetParser(aVersion)
      ' The standard script is parsed with the same grammar, the server's, as the client script.
      Dim lParserVacia As TSqlParser = ParseadorScriptPersonalizado.GetParser(aVersion)

      Dim lErroresCliente As IList(Of ParseError)
      Dim lErroresVacia As IList(Of ParseError)

      lErroresCliente = Nothing
      lErroresVacia = Nothing

      'Comparamos los scripts con el parser de la versión 130 para limpiar el código
      Dim lScriptCliente As TSqlScript = lParserCliente.Parse(lTRDrbCliente, lErroresCliente)
      Dim lScriptVacia As TSqlScript = lParserVacia.Parse(lTRDrbVacia, lErroresVacia)

      'Procesamos errores
      If Not lErroresCliente Is Nothing AndAlso lErroresCliente.Count > 0 Then Throw New Exception($"Script de cliente no válido. Objeto: {aObjeto}, Línea: {lErroresCliente.First.Line}, Columna: {lErroresCliente.First.Column}, Mensaje: {lErroresCliente.First.Message}")
      If Not lErroresVacia Is Nothing AndAlso lErroresVacia.Count > 0 Then Throw New Exception($"Script estándar no válido. Objeto: {aObjeto}, Línea: {lErroresVacia.First.Line}, Columna: {lErroresVacia.First.Column}, Mensaje: {lErroresVacia.First.Message}")

      'Validamos que los scripts sean compatibles
      'Comprobamos que haya un batch
      'Script limpio del cliente
      If lScriptCliente.Batches.Count <> 1 Then Throw New Exception("Script de cliente no válido. Debe contener un único batch")
      ' Only the first batch of the standard script is searched. An empty standard script makes
      ' First throw, and that is reported through aError.
      Dim listaStatementsScriptVacia As IList(Of TSqlStatement) = lScriptVacia.Batches.First().Statements
      'La versión vacía debe ser una de sp_helptext, o un Create Procedure
      Dim lVaciaCreate As CreateProcedureStatement = listaStatementsScriptVacia.Where(Function(ss) TypeOf (ss) Is CreateProcedureStatement).FirstOrDefault()
      If lVaciaCreate Is Nothing Then
        Throw New Exception("Script estándar no válido. No se encontró statement CREATE PROCEDURE")
      End If

      'Renravia recuperamos el create function del original, cambiando el nombre de la función por la del original, para evitar
      'posibles diferencias debidas a un posible cambio de nombre en la función para que no sea cliente
      Dim lClienteCreate As CreateProcedureStatement = Nothing
      Dim lSpCreate As New System.Text.StringBuilder
      ' Each CREATE PROCEDURE in the client batch appends its own standard header plus a body, so
      ' two such statements give two concatenated ALTERs.
      For Each batch As TSqlBatch In lScriptCliente.Batches
        For Each statement As TSqlStatement In batch.Statements

          If TypeOf (statement) Is CreateProcedureStatement Then
            lClienteCreate = CType(statement, CreateProcedureStatement)

            'Hemos encontrado el primer create, necesitamos renombrar
            'Estado en el que se ha encontrado el CREATE
            Dim lActual As CreateProcedureStatement = lVaciaCreate
            ' Copying starts at token 0 of the whole script, not at the statement's first token,
            ' so anything in that batch before CREATE is copied too. It stops at the AS of the
            ' body and does not append it; the client loop supplies the AS.
            Dim lAsCuerpo As Integer = Global.Hotfixeador.ParseadorScriptPersonalizado.AsDelCuerpo(lActual)
            For ind As Integer = 0 To lActual.LastTokenIndex
              Dim TipoToken As TSqlTokenType = lActual.ScriptTokenStream(ind).TokenType
              If ind = lAsCuerpo Then
                Exit For
              ElseIf TipoToken = TSqlTokenType.Create Then
                'Añadimos un Alter en lugar de un Create para poder trabajar con la cadena
                lSpCreate.Append("ALTER")
              Else
                lSpCreate.Append(lActual.ScriptTokenStream(ind).Text)
              End If
            Next

            'Estado en el que se ha encontrado el As
            lActual = lClienteCreate
            Dim lHaEmpezado As Boolean = False
            ' Copying starts at the AS of the body, or at a block comment after CREATE, so a block
            ' comment written before that AS is kept and one before CREATE is not. It ends at the
            ' statement's last token, so anything after the statement is left out.
            lAsCuerpo = Global.Hotfixeador.ParseadorScriptPersonalizado.AsDelCuerpo(lActual)
            For ind As Integer = lActual.FirstTokenIndex To lActual.LastTokenIndex

              Dim TipoToken As TSqlTokenType = lActual.ScriptTokenStream(ind).TokenType
              If lHaEmpezado Then
                lSpCreate.Append(lActual.ScriptTokenStream(ind).Text)
              ElseIf ind = lAsCuerpo Or TipoToken = TSqlTokenType.MultilineComment Then
                lHaEmpezado = True
                lSpCreate.Append(lActual.ScriptTokenStream(ind).Text)
              End If

            Next
          End If

        Next
      Next

      ' This is reached when the client batch has no CREATE PROCEDURE. Without it, an empty string
      ' would be returned as a success.
      If lClienteCreate Is Nothing Then 'Esto no debería pasar nunca...
        Throw New Exception("Script estándar no válido. No se encontró statement CREATE PROCEDURE")
      End If

      lRes = lSpCreate.ToString()

    Catch ex As Exception
      aError = ex.Message
      lRes = Nothing
    End Try
    Return lRes

  End Function

  ''' <summary>Procesa una función de base con un parseador de la version 130 para comparar con el script de cliente
  ''' y devuelve un Create Function con la versión de cliente, pero alterando el nombre a crear, por si la función es cliente,
  ''' evitando así que en la comparación salgan diferencias falsas debidas a la presencia o no de SET ANSI_NULLS y QUOTED_IDENTIFIERS recomendadas en la versión 130
  ''' o si por el contrario, se trata de un update</summary>
  ''' <param name="aVersion">Versión mínima del parseador requerida para procesar el script</param>
  ''' <param name="aObjeto">Mínimo objeto a parsear, mostrado en caso de error</param>
  ''' <param name="aScriptVacia">Script de base de datos sin modificar (versión sin cliente)</param>
  ''' <param name="aScriptCliente">Script de base de datos de cliente</param>
  ''' <param name="aError">Error de salida en caso de surgir</param>
  ''' <returns>Script vacío, con los cambios de el de cliente, devuelve nothing en caso de excepción o no posibilidad de implementación</returns>
  Public Shared Function ProcesaFuncion(aVersion As SqlVersion, aObjeto As String, aScriptVacia As String, aScriptCliente As String, ByRef aError As String) As String
    ' Same steps and failure handling as ProcesaStoredProcedure, applied to CREATE FUNCTION.
    Dim lRes As String
    Try

      'Creamos los objetos necesarios para parsear
      Dim lTRDrbCliente As New System.IO.StringReader(aScriptCliente)
      Dim lTRDrbVacia As New System.IO.StringReader(aScriptVacia)
      Dim lParserCliente As TSqlParser = ParseadorScriptPersonalizado.GetParser(aVersion)
      Dim lParserVacia As TSqlParser = ParseadorScriptPersonalizado.GetParser(aVersion)

      Dim lErroresCliente As IList(Of ParseError)
      Dim lErroresVacia As IList(Of ParseError)

      lErroresCliente = Nothing
      lErroresVacia = Nothing

      'Comparamos los scripts con el parser de la versión 130 para limpiar el código
      Dim lScriptCliente As TSqlScript = lParserCliente.Parse(lTRDrbCliente, lErroresCliente)
      Dim lScriptVacia As TSqlScript = lParserVacia.Parse(lTRDrbVacia, lErroresVacia)

      'Procesamos errores
      If Not lErroresCliente Is Nothing AndAlso lErroresCliente.Count > 0 Then Throw New Exception($"Script de cliente no válido. Objeto: {aObjeto}, Línea: {lErroresCliente.First.Line}, Columna: {lErroresCliente.First.Column}, Mensaje: {lErroresCliente.First.Message}")
      If Not lErroresVacia Is Nothing AndAlso lErroresVacia.Count > 0 Then Throw New Exception($"Script estándar no válido. Objeto: {aObjeto}, Línea: {lErroresVacia.First.Line}, Columna: {lErroresVacia.First.Column}, Mensaje: {lErroresVacia.First.Message}")

      'Validamos que los scripts sean compatibles
      'Comprobamos que haya un batch
      'Script limpio del cliente
      If lScriptCliente.Batches.Count <> 1 Then Throw New Exception("Script de cliente no válido. Debe contener un único batch")
      Dim listaStatementsScriptVacia As IList(Of TSqlStatement) = lScriptVacia.Batches.First().Statements
      'La versión vacía debe ser una de sp_helptext, o un Create Function
      Dim lVaciaCreate As CreateFunctionStatement = listaStatementsScriptVacia.Where(Function(ss) TypeOf (ss) Is CreateFunctionStatement).FirstOrDefault()
      If lVaciaCreate Is Nothing Then
        Throw New Exception("Script estándar no válido. No se encontró statement CREATE FUNCTION")
      End If

      'Renravia recuperamos el create function del original, cambiando el nombre de la función por la del original, para evitar
      'posibles diferencias debidas a un posible cambio de nombre en la función para que no sea cliente
      Dim lClienteCreate As CreateFunctionStatement = Nothing
      Dim lSpCreate As New System.Text.StringBuilder
      For Each batch As TSqlBatch In lScriptCliente.Batches
        For Each statement As TSqlStatement In batch.Statements

          If TypeOf (statement) Is CreateFunctionStatement Then
            lClienteCreate = CType(statement, CreateFunctionStatement)

            'Hemos encontrado el primer create, necesitamos renombrar
            'Estado en el que se ha encontrado el CREATE
            Dim lActual As CreateFunctionStatement = lVaciaCreate
            ' For functions, the header up to AS includes the standard RETURNS clause and any WITH
            ' options, so the client's versions of those are dropped.
            Dim lAsCuerpo As Integer = Global.Hotfixeador.ParseadorScriptPersonalizado.AsDelCuerpo(lActual)
            For ind As Integer = 0 To lActual.LastTokenIndex
              Dim TipoToken As TSqlTokenType = lActual.ScriptTokenStream(ind).TokenType
              If ind = lAsCuerpo Then
                Exit For
              ElseIf TipoToken = TSqlTokenType.Create Then
                'Añadimos un Alter en lugar de un Create para poder trabajar con la cadena
                lSpCreate.Append("ALTER")
              Else
                lSpCreate.Append(lActual.ScriptTokenStream(ind).Text)
              End If
            Next

            'Estado en el que se ha encontrado el As
            lActual = lClienteCreate
            Dim lHaEmpezado As Boolean = False
            lAsCuerpo = Global.Hotfixeador.ParseadorScriptPersonalizado.AsDelCuerpo(lActual)
            For ind As Integer = lActual.FirstTokenIndex To lActual.LastTokenIndex

              Dim TipoToken As TSqlTokenType = lActual.ScriptTokenStream(ind).TokenType
              If lHaEmpezado Then
                lSpCreate.Append(lActual.ScriptTokenStream(ind).Text)
              ElseIf ind = lAsCuerpo Or TipoToken = TSqlTokenType.MultilineComment Then
                lHaEmpezado = True
                lSpCreate.Append(lActual.ScriptTokenStream(ind).Text)
              End If

            Next
          End If

        Next
      Next

      ' Without this, a client script with no CREATE FUNCTION would return an empty string as a
      ' success.
      If lClienteCreate Is Nothing Then 'Esto no debería pasar nunca...
        Throw New Exception("Script estándar no válido. No se encontró statement CREATE FUNCTION")
      End If

      lRes = lSpCreate.ToString()

    Catch ex As Exception
      aError = ex.Message
      lRes = Nothing
    End Try
    Return lRes

  End Function

End Class
